/* Stand-in for IQHDT_DLL.dll, the native phonetic engine behind IQHDT_API (src/IQHDT_API.vb).
 * It is not the engine: it only gives back the Zhuyin symbols it is handed, without spaces, or
 * spells them symbol by symbol in Tongyong or Hanyu pinyin, tones as digits. Only the calls that
 * CharToMapCode makes are here. Strings are UTF-16, as CharSet.Unicode passes them. */
#include <stdio.h>
#include <stdint.h>
#include <string.h>

#define MAX_HANDLES 16
#define BUF_LEN 256

static int used[MAX_HANDLES + 1];
static uint16_t buffers[MAX_HANDLES + 1][BUF_LEN];

/* Zhuyin symbol, Hanyu pinyin, Tongyong pinyin; a tone mark maps to its digit in both. */
static const struct { uint16_t zhuyin; const char *hanyu, *tongyong; } table[] = {
    {0x3105, "b", "b"}, {0x3106, "p", "p"}, {0x3107, "m", "m"}, {0x3108, "f", "f"},
    {0x3109, "d", "d"}, {0x310A, "t", "t"}, {0x310B, "n", "n"}, {0x310C, "l", "l"},
    {0x310D, "g", "g"}, {0x310E, "k", "k"}, {0x310F, "h", "h"}, {0x3110, "j", "j"},
    {0x3111, "q", "c"}, {0x3112, "x", "s"}, {0x3113, "zh", "jh"}, {0x3114, "ch", "ch"},
    {0x3115, "sh", "sh"}, {0x3116, "r", "r"}, {0x3117, "z", "z"}, {0x3118, "c", "c"},
    {0x3119, "s", "s"}, {0x311A, "a", "a"}, {0x311B, "o", "o"}, {0x311C, "e", "e"},
    {0x311D, "e", "e"}, {0x311E, "ai", "ai"}, {0x311F, "ei", "ei"}, {0x3120, "ao", "ao"},
    {0x3121, "ou", "ou"}, {0x3122, "an", "an"}, {0x3123, "en", "en"}, {0x3124, "ang", "ang"},
    {0x3125, "eng", "eng"}, {0x3126, "er", "er"}, {0x3127, "i", "i"}, {0x3128, "u", "u"},
    {0x3129, "v", "yu"}, {0x02CA, "2", "2"}, {0x02C7, "3", "3"}, {0x02CB, "4", "4"},
    {0x02D9, "5", "5"},
};

static int valid(int handle) { return handle > 0 && handle <= MAX_HANDLES && used[handle]; }

int IQHDT_CreateHdl(void)
{
    for (int h = 1; h <= MAX_HANDLES; h++)
        if (!used[h]) { used[h] = 1; buffers[h][0] = 0; return h; }
    return 0;
}

void IQHDT_CloseHdl(int handle)
{
    if (valid(handle)) used[handle] = 0;
}

/* True when the table file opens; a backslash in the path is a folder separator. */
int IQHDT_LoadTBL(int handle, const uint16_t *tblFName)
{
    char path[1024];
    size_t n = 0;
    if (!valid(handle) || tblFName == NULL) return 0;
    for (; *tblFName && n + 3 < sizeof path; tblFName++) {
        uint16_t c = *tblFName == '\\' ? '/' : *tblFName;
        if (c < 0x80) path[n++] = (char)c;
        else if (c < 0x800) { path[n++] = 0xC0 | c >> 6; path[n++] = 0x80 | (c & 0x3F); }
        else { path[n++] = 0xE0 | c >> 12; path[n++] = 0x80 | ((c >> 6) & 0x3F); path[n++] = 0x80 | (c & 0x3F); }
    }
    path[n] = 0;
    FILE *f = fopen(path, "rb");
    if (f == NULL) return 0;
    fclose(f);
    return 1;
}

void IQHDT_SetCmpIDToZYin(int handle) { (void)handle; }

static int isTone(uint16_t c) { return c == 0x02CA || c == 0x02C7 || c == 0x02CB || c == 0x02D9; }

/* The spelling of one symbol in column 1 (Hanyu) or 2 (Tongyong); NULL when it has none. */
static const char *spell(uint16_t symbol, int column)
{
    for (size_t i = 0; i < sizeof table / sizeof table[0]; i++)
        if (table[i].zhuyin == symbol) return column == 1 ? table[i].hanyu : table[i].tongyong;
    return NULL;
}

/* column 0 gives the symbols back; spaces are dropped, tone marks too without withTone. */
static uint16_t *convert(int handle, const uint16_t *keyin, int withTone, int column)
{
    size_t n = 0;
    if (!valid(handle)) return NULL;
    uint16_t *out = buffers[handle];
    for (; keyin && *keyin && n + 1 < BUF_LEN; keyin++) {
        if (*keyin == ' ' || (isTone(*keyin) && !withTone)) continue;
        const char *spelled = column == 0 ? NULL : spell(*keyin, column);
        if (spelled == NULL) { out[n++] = *keyin; continue; }
        while (*spelled && n + 1 < BUF_LEN) out[n++] = (uint16_t)*spelled++;
    }
    out[n] = 0;
    return out;
}

uint16_t *IQHDT_ToZYinPtr(int handle, const uint16_t *keyin, int withTone) { return convert(handle, keyin, withTone, 0); }
uint16_t *IQHDT_ToHPinPtr(int handle, const uint16_t *keyin, int withTone) { return convert(handle, keyin, withTone, 1); }
uint16_t *IQHDT_ToTPinPtr(int handle, const uint16_t *keyin, int withTone) { return convert(handle, keyin, withTone, 2); }
