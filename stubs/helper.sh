#!/bin/sh
# Stand-in for the helper programs that ExternalApplication starts (install folder) and for the
# system's explorer.exe, iexplore.exe and RunDll32: it appends a line "name|arguments|working
# directory" to the file named by HELPER_LOG.
echo "$(basename "$0")|$*|$(pwd)" >> "${HELPER_LOG:-/tmp/helper.log}"
