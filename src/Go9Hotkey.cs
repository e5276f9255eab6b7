/*
 * Finds the keyboard layout ID of the IME whose "Ime File" value is GOING9.IME under the machine's
 * keyboard layouts and wires that layout into the current user's input settings.
 * GetAsianImeKeyboardLayout is the first step of every other routine: it yields the layout ID
 * string and the same ID as four reversed bytes, the form the Hot Keys values store.
 * PreloadKL_Going9 rewrites the user's Preload list so the IME comes right after the first layout.
 * SetHotkey_CtrlShift0 and SetAsianImeHotkey point one Hot Keys entry with fixed modifier and
 * virtual-key bytes at the IME and then load it with LoadKeyboardLayout. Hex helpers convert
 * between eight-character hex text and four-byte REG_BINARY values in both byte orders, and only
 * SetHotkey_CtrlShift0 logs its errors through FileLogController instead of rethrowing them.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Collections;

namespace FenviVex
{
    public class Go9Hotkey
    {
        /// <summary>
        /// Passed to LoadKeyboardLayout so the loaded layout is also activated.
        /// </summary>
        private static UInt32 KLF_ACTIVATE = 0x00000001;
        [DllImport("user32", SetLastError = false)]
        private static extern UInt32 ActivateKeyboardLayout(UInt32 hkl, UInt32 Flags);
        [DllImport("user32", SetLastError = false)]
        private static extern UInt32 UnloadKeyboardLayout(UInt32 hkl);
        [DllImport("user32", SetLastError = false)]
        private static extern UInt32 LoadKeyboardLayout(string pwszKLID, UInt32 Flags);
        [DllImport("user32", SetLastError = false)]
        private static extern UInt32 GetKeyboardLayoutList(Int32 nBuff, UInt32[] List);
        enum KeyModifier
        {
            Ctrl_Shift = 0,
            Alt_Shift = 1
        }
        enum VirtualKey
        {
            VK_0 = 0,
            VK_1 = 1,
            VK_2 = 2,
            VK_3 = 3,
            VK_4 = 4,
            VK_5 = 5,
            VK_6 = 6,
            VK_7 = 7,
            VK_8 = 8,
            VK_9 = 9
        }

        /// <summary>
        /// Moves the GOING9.IME layout into the slot right after the first entry of the current
        /// user's Preload list; it returns true at once when the IME already holds the first entry
        /// and false when the IME is not installed.
        /// </summary>
        private bool PreloadKL_Going9()
        {
            byte[] imeKLBackward = new byte[4];
            string imeKL = "00000000";
            bool blSettinged = false;

            bool blIME_going9_Installed = false;
            // htPeloadKL holds the current list, and htPeloadKLNew builds the renumbered one; its
            // keys only serve as value names, so the hashtable's enumeration order does not
            // matter.
            SortedList htPeloadKL = new SortedList();
            Hashtable htPeloadKLNew = new Hashtable();
            bool blFirstStart = true;
            int nPreloadOrderID = 0;

            try
            {
                blIME_going9_Installed = GetAsianImeKeyboardLayout("GOING9.IME",
                                                                    ref imeKL,
                                                                    ref imeKLBackward);
                if (!blIME_going9_Installed)
                    return false;

                // If the Preload key is missing, reg is null and the resulting exception is
                // rethrown to the caller.
                using (RegistryKey reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Keyboard Layout\\Preload"))
                {
                    // Entries are kept in numeric order of their value names, so "first" below is
                    // the lowest number, normally value "1"; every name must parse as an integer.
                    foreach (String strKeyName in reg.GetValueNames())
                    {
                        htPeloadKL.Add(Convert.ToInt32(strKeyName), reg.GetValue(strKeyName));
                    }
                    foreach (DictionaryEntry kl in htPeloadKL)
                    {
                        if (blFirstStart)
                        {
                            // The comparison is exact and case-sensitive against the subkey name
                            // found under the machine's keyboard layouts.
                            if (kl.Value.ToString() == imeKL)
                            {
                                return true;
                            }
                            else
                            {
                                // Example: first key "1" keeps slot 1 and the IME goes into
                                // slot 2.
                                nPreloadOrderID = Convert.ToInt32(kl.Key);
                                htPeloadKLNew.Add(kl.Key, kl.Value);
                                nPreloadOrderID++;
                                htPeloadKLNew.Add(nPreloadOrderID.ToString(), imeKL);
                                blFirstStart = false;
                            }
                        }
                        else
                        {
                            // An IME entry further down is skipped, so the IME appears once: 1=A,
                            // 2=B, 3=IME becomes 1=A, 2=IME, 3=B.
                            if (kl.Value.ToString() != imeKL)
                            {
                                nPreloadOrderID++;
                                htPeloadKLNew.Add(nPreloadOrderID.ToString(), kl.Value);
                            }
                        }
                    }
                }
                using (RegistryKey reg2 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Keyboard Layout",true))
                {
                    // The old subtree is deleted and recreated empty so that no value from the old
                    // numbering survives; an empty Preload list ends up as an empty key.
                    reg2.DeleteSubKeyTree("Preload");
                    reg2.CreateSubKey("Preload").Close();
                }
                using (RegistryKey reg3 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Keyboard Layout\\Preload", true))
                {
                    foreach (DictionaryEntry kl in htPeloadKLNew)
                    {
                        // The first entry's key is a boxed int and the others are strings, which
                        // is why both sides go through ToString.
                        reg3.SetValue(kl.Key.ToString(), kl.Value.ToString());
                    }
                }
                return blSettinged;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 取得輸入法註冊機碼。
        /// </summary>
        /// <param name="strImeName">輸入法註冊名稱</param>
        /// <param name="imeKL">傳回輸入法註冊機碼，ex:E0010404</param>
        /// <param name="imeKLBackward">傳回輸入法註冊機碼倒序值</param>
        /// <returns>傳回是否已存在</returns>
        public bool GetAsianImeKeyboardLayout(string strImeName, ref string imeKL, ref byte[] imeKLBackward)
        {
            // imeKL and imeKLBackward keep the caller's values when no subkey matches.
            bool blImeExists = false;
            try
            {
                // A missing Keyboard Layouts key leaves reg null, and the resulting exception is
                // rethrown.
                using (RegistryKey reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Control\\Keyboard Layouts"))
                {
                    foreach (String strKeyName in reg.GetSubKeyNames())
                    {
                        // Only layout IDs starting with "E" are scanned, in any case (Mono's
                        // registry gives key names in lower case); the match is case-insensitive
                        // on the "Ime File" value, and the last match wins if several exist.
                        if (strKeyName.StartsWith("E", StringComparison.OrdinalIgnoreCase)) // E000XXXX 日文、韓文 中文), D--俄文, 0d0d--希伯來文
                        {
                            using (RegistryKey keyLayout = reg.OpenSubKey(strKeyName))
                            {
                                // A subkey without "Ime File" reads as "" and does not match.
                                if (Convert.ToString(keyLayout.GetValue("Ime File")).ToUpperInvariant().Equals(strImeName.ToUpper()))
                                {

                                    imeKL = strKeyName;
                                    // Example: "E0010404" yields {0x04, 0x04, 0x01, 0xE0}, the
                                    // byte order in which Hot Keys entries store Target IME.
                                    imeKLBackward = HexTo4BytesArrayBackwardForTargetIME(strKeyName);
                                    blImeExists = true;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blImeExists;
        }

        /// <summary>
        /// Runs the same Hot Keys walk as SetHotkey_CtrlShift0, but any failure is rethrown rather
        /// than logged.
        /// </summary>
        private bool SetAsianImeHotkey(KeyModifier keyModifier,
                                        VirtualKey virtualKey,
                                        string imeName)
        {
            byte[] imeKLBackward = new byte[4];
            string imeKL = "00000000";
            // Starting ID used when no subkey has '1' as its sixth character, so the first entry
            // created is then 00000101.
            string KeyID = "00000100";
            // Both values are the hex text of the stored REG_BINARY bytes in stored order, as
            // GetRegistryKeyBinaryValue produces it.
            string hotKeyModifiers = "06C00000";
            string hotVirtualKey = "30000000"; // 字面顯示為0x00000030
            bool blHotKeySettinged = false;
            bool blShift0Settinged = false;
            bool blIME_going9_Installed = false;

            try
            {
                using (RegistryKey reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Control Panel\\Input Method\\Hot Keys", true))
                {
                    // When the IME is absent, nothing under Hot Keys is read or changed.
                    blIME_going9_Installed = GetAsianImeKeyboardLayout("GOING9.IME", ref imeKL, ref imeKLBackward);
                    if (!blIME_going9_Installed)
                        return false;

                    if (reg != null)
                    {
                        foreach (String imeHotKeyID in reg.GetSubKeyNames())
                        {
                            // Only IDs whose sixth character is '1', such as 00000104, are
                            // handled; a name shorter than six characters throws.
                            if (imeHotKeyID.Substring(5, 1).Equals("1"))
                            {
                                using (RegistryKey key = reg.OpenSubKey(imeHotKeyID, true))
                                {
                                    string strReadValue = "";
                                    // A subkey without a Key Modifiers value makes GetValueKind
                                    // throw, which ends the whole walk.
                                    strReadValue = GetRegistryKeyBinaryValue(key, "Key Modifiers");

                                    //這邊要把已註冊這兩個鍵盤事件的人們重設
                                    byte[] targetIme = key.GetValue("Target IME") as byte[];
                                    // Any scanned entry already aimed at the IME is cleared first
                                    // and a matching entry is re-aimed below, so at most one
                                    // scanned entry is left targeting the IME.
                                    if (targetIme != null && BitConverter.ToString(targetIme) == BitConverter.ToString(imeKLBackward))
                                    {
                                        key.SetValue("Target IME", new byte[] { 00, 00, 00, 00 });
                                    }
                                    if (strReadValue.Trim().ToUpperInvariant().Equals(hotKeyModifiers))
                                    {
                                        strReadValue = GetRegistryKeyBinaryValue(key, "Virtual Key");
                                        if (strReadValue.Trim().ToUpperInvariant().Equals(hotVirtualKey)) //0x00000030
                                        {
                                            // The first entry with the wanted modifiers and key
                                            // keeps its ID; later duplicates are deleted so that
                                            // only one such binding remains.
                                            if (blShift0Settinged == false)
                                            {
                                                blShift0Settinged = true;
                                                key.SetValue("Target IME", imeKLBackward, RegistryValueKind.Binary);
                                                LoadKeyboardLayout(imeKL, KLF_ACTIVATE);
                                                blHotKeySettinged = true;
                                            }
                                            else
                                            {
                                                reg.DeleteSubKeyTree(imeHotKeyID);
                                            }

                                        }
                                    }
                                    // KeyID ends as the last scanned ID in GetSubKeyNames order,
                                    // and the new ID below is derived from it.
                                    KeyID = imeHotKeyID;
                                }
                            }
                        }
                        if (blShift0Settinged == false)
                        {
                            // The ID is hex. Example: last ID "00000109" gives 0x109 + 1 and the
                            // name "0000010A"; the fixed "00000" prefix only yields eight
                            // characters for three-digit numbers.
                            KeyID = "00000" + System.Convert.ToString(System.Convert.ToInt32(KeyID, 16) + 1, 16).ToUpperInvariant();
                            reg.CreateSubKey(KeyID).Close();
                            RegistryKey key = reg.OpenSubKey(KeyID, true);
                            // HexTo4BytesArray keeps the string's byte order, so the stored bytes
                            // read back as the same hex text that the loop matches.
                            key.SetValue("Key Modifiers", HexTo4BytesArray(hotKeyModifiers));
                            key.SetValue("Virtual Key", HexTo4BytesArray(hotVirtualKey));
                            key.SetValue("Target IME", imeKLBackward);
                            LoadKeyboardLayout(imeKL, KLF_ACTIVATE);
                            key.Close();
                            blHotKeySettinged = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blHotKeySettinged;
        }
        /// <summary>
        /// 將REG_BINARY變數的值列出來
        /// </summary>
        /// <param name="RegKey">RegistryKey物件</param>
        /// <param name="KeyName">變數名稱</param>
        /// <returns>傳回變數內容字串</returns>
        private string GetRegistryKeyBinaryValue(RegistryKey RegKey, string KeyName)
        {
            // GetValueKind throws when the value does not exist, so a missing value fails before
            // the try.
            RegistryValueKind sValueType = RegKey.GetValueKind(KeyName);
            string sValue = "";
            try
            {
                // Each byte becomes two uppercase hex digits in stored order, so {0x30, 0, 0, 0}
                // gives "30000000"; a value that is not binary fails the cast.
                foreach (Byte kB in (Byte[])RegKey.GetValue(KeyName))
                    sValue = sValue + kB.ToString("X2");
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return sValue;
        }
        /// <summary>
        /// 將 hex 字串值轉換為 byte[4] 然後給 Registry 用
        /// </summary>
        /// <param name="strHex">hex 字串值</param>
        /// <returns>bytep[4] 然後給 Registry 用</returns>
        private byte[] HexTo4BytesArray(string strHex)
        {
            byte[] bHex = new byte[4];

            try
            {
                // Example: "06C00000" gives {0x06, 0xC0, 0x00, 0x00}; a string shorter than eight
                // characters throws, and characters past the eighth are ignored.
                bHex[0] = byte.Parse(strHex.Substring(0, 2), System.Globalization.NumberStyles.HexNumber);
                bHex[1] = byte.Parse(strHex.Substring(2, 2), System.Globalization.NumberStyles.HexNumber);
                bHex[2] = byte.Parse(strHex.Substring(4, 2), System.Globalization.NumberStyles.HexNumber);
                bHex[3] = byte.Parse(strHex.Substring(6, 2), System.Globalization.NumberStyles.HexNumber);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return bHex;
        }

        /// <summary>
        /// 將 hex 字串值轉換為 倒序 byte[4] 然後給 Registry 用給 Targe IME
        /// </summary>
        /// <param name="strHex">hex 字串值</param>
        /// <returns>倒序 bytep[4] 然後給 Registry 用給 Targe IME</returns>
        private byte[] HexTo4BytesArrayBackwardForTargetIME(string strHex)
        {
            byte[] bHex = new byte[4];

            try
            {
                // The pairs are taken from the end, so the text is read as a big-endian number and
                // stored little-endian, which is the form Target IME values compare against.
                bHex[0] = byte.Parse(strHex.Substring(6, 2), System.Globalization.NumberStyles.HexNumber);
                bHex[1] = byte.Parse(strHex.Substring(4, 2), System.Globalization.NumberStyles.HexNumber);
                bHex[2] = byte.Parse(strHex.Substring(2, 2), System.Globalization.NumberStyles.HexNumber);
                bHex[3] = byte.Parse(strHex.Substring(0, 2), System.Globalization.NumberStyles.HexNumber);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return bHex;
        }

        /// <summary>
        /// Binds the fixed modifier and virtual-key bytes to the GOING9.IME layout under the user's
        /// Hot Keys and loads that layout; it returns false when the IME is missing, and it logs
        /// errors instead of throwing them.
        /// </summary>
        public bool SetHotkey_CtrlShift0()
        {
            byte[] imeKLBackward = new byte[4];
            string imeKL = "00000000";
            string KeyID = "00000100";
            string hotKeyModifiers = "06C00000";
            string hotVirtualKey = "30000000"; // 字面顯示為0x00000030
            bool blHotKeySettinged = false;
            bool blShift0Settinged = false;
            bool blIME_going9_Installed = false;

            try
            {
                using (RegistryKey reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Control Panel\\Input Method\\Hot Keys", true))
                {
                    blIME_going9_Installed = GetAsianImeKeyboardLayout("GOING9.IME", ref imeKL, ref imeKLBackward);
                    if (!blIME_going9_Installed)
                        return false;

                    if (reg != null)
                    {
                        foreach (String imeHotKeyID in reg.GetSubKeyNames())
                        {
                            if (imeHotKeyID.Substring(5, 1).Equals("1"))
                            {
                                using (RegistryKey key = reg.OpenSubKey(imeHotKeyID, true))
                                {
                                    string strReadValue = "";
                                    strReadValue = GetRegistryKeyBinaryValue(key, "Key Modifiers");

                                    //這邊要把已註冊這兩個鍵盤事件的人們重設
                                    byte[] targetIme = key.GetValue("Target IME") as byte[];
                                    // Because clearing comes before the match test, an entry that
                                    // already targeted the IME is zeroed and then set again when
                                    // it turns out to be the chosen binding.
                                    if (targetIme != null && BitConverter.ToString(targetIme) == BitConverter.ToString(imeKLBackward))
                                    {
                                        key.SetValue("Target IME", new byte[] { 00, 00, 00, 00 });
                                    }
                                    if (strReadValue.Trim().ToUpperInvariant().Equals(hotKeyModifiers))
                                    {
                                        strReadValue = GetRegistryKeyBinaryValue(key, "Virtual Key");
                                        if (strReadValue.Trim().ToUpperInvariant().Equals(hotVirtualKey)) //0x00000030
                                        {
                                            if (blShift0Settinged == false)
                                            {
                                                blShift0Settinged = true;
                                                key.SetValue("Target IME", imeKLBackward, RegistryValueKind.Binary);
                                                // The layout is loaded and activated as soon as an
                                                // existing binding is updated, without waiting for
                                                // the walk to finish.
                                                LoadKeyboardLayout(imeKL, KLF_ACTIVATE);
                                                blHotKeySettinged = true;
                                            }
                                            else
                                            {
                                                // The names were taken as an array before the loop,
                                                // so deleting a subkey here does not disturb the
                                                // loop.
                                                reg.DeleteSubKeyTree(imeHotKeyID);
                                            }

                                        }
                                    }
                                    KeyID = imeHotKeyID;
                                }
                            }//if註冊碼第6碼為1
                        }//foreach reg.GetSubKeyNames()
                        if (blShift0Settinged == false)
                        {
                            // Same hex increment as in SetAsianImeHotkey: when no IDs were
                            // scanned, 00000100 becomes 00000101.
                            KeyID = "00000" + System.Convert.ToString(System.Convert.ToInt32(KeyID, 16) + 1, 16).ToUpperInvariant();
                            reg.CreateSubKey(KeyID).Close();
                            RegistryKey key = reg.OpenSubKey(KeyID, true);
                            key.SetValue("Key Modifiers", HexTo4BytesArray(hotKeyModifiers));
                            key.SetValue("Virtual Key", HexTo4BytesArray(hotVirtualKey));
                            key.SetValue("Target IME", imeKLBackward);
                            LoadKeyboardLayout(imeKL, KLF_ACTIVATE);
                            key.Close();
                            blHotKeySettinged = true;
                        }//if blShift0Settinged
                    }//if reg !=null
                }
            }
            catch (Exception ex)
            {
                // After logging, the method returns whatever blHotKeySettinged held when the error
                // happened, so a failure after the binding was set still returns true.
                FileLogController.WriteToErrLog("FenviVex.Go9Hotkey.SetHotkey_CtrlShift0", ex);
            }
            return blHotKeySettinged;

        }
    }
}
