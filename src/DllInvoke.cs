/*
 * Wraps one native DLL loaded by path: the constructor puts the module handle in hLib, Invoke
 * turns an exported function into a delegate of a type the caller gives, and Dispose or the
 * finalizer frees the module only while hLib is non-zero.
 */
using System;
using System.Runtime.InteropServices;

namespace FenviVex
{
    public class DllInvoke : IDisposable
    {
        /// <summary>
        /// When a full path is given, this flag makes Windows look for the DLL's own dependencies
        /// in that DLL's folder first.
        /// </summary>
        const int LOAD_WITH_ALTERED_SEARCH_PATH = 0x00000008;
        /// <summary>
        /// Zero means not loaded or already freed, and both release paths check it before calling
        /// FreeLibrary.
        /// </summary>
        public IntPtr hLib;
        [DllImport("kernel32.dll", EntryPoint = "LoadLibraryEx")]
        private static extern IntPtr LoadLibraryEx(string dllFilePath, IntPtr hFile, uint dwFlags);
        [DllImport("kernel32.dll", EntryPoint = "GetProcAddress")]
        private static extern IntPtr GetProcAddress(IntPtr lib, string funcName);
        [DllImport("kernel32.dll", EntryPoint = "FreeLibrary")]
        private static extern bool FreeLibrary(IntPtr lib);

        public DllInvoke(string DLLPath)
        {
            try
            {
                hLib = LoadLibraryEx(DLLPath, IntPtr.Zero, LOAD_WITH_ALTERED_SEARCH_PATH);
                if (hLib == IntPtr.Zero)
                {
                    int error = Marshal.GetLastWin32Error();
                    throw new ApplicationException(string.Format
                    ("There was an error during dll loading : {0}, error - {1}", DLLPath, error));
                }
            }
            catch { }
        }
        ~DllInvoke()
        {
            if (hLib != IntPtr.Zero)
            {
                FreeLibrary(hLib);
            }

        }
        public Delegate Invoke(string APIName, Type t)
        {
            Delegate obj = null;
            try
            {
                IntPtr api = GetProcAddress(hLib, APIName);
                // If the name is not exported, GetProcAddress gives IntPtr.Zero and this
                // conversion throws, so the empty catch makes Invoke return null; t must be a
                // delegate type that matches the native signature.
                obj = Marshal.GetDelegateForFunctionPointer(api, t);
            }
            catch (Exception)
            {
            }
            return obj;

        }
        #region IDisposable
        public void Dispose()
        {
            if (hLib != IntPtr.Zero)
            {
                FreeLibrary(hLib);
                // Zeroing the handle keeps the finalizer from freeing the module a second time.
                hLib = IntPtr.Zero;
            }
        }
        #endregion IDisposable
    }
}
