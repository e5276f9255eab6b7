/*
 * Tests of the native parts: Go9Hotkey reading and writing the keyboard layout and hot key entries
 * of the registry, DllInvoke loading a library and calling its exports through delegates, and
 * ExternalApplication starting other programs. The hot key test writes a layout entry under
 * LocalMachine and hot key entries under CurrentUser and removes both in a finally block. The
 * launch test copies one helper script under every program name, on the install folder and on a
 * folder put first on PATH, and compares the lines it logs.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using FenviVex;
using Microsoft.Win32;
using Xunit;

public class NativeTests
{
    /// <summary>
    /// Registry paths, relative to LocalMachine and CurrentUser, that Go9Hotkey reads and writes.
    /// </summary>
    const string LayoutsKey = @"System\CurrentControlSet\Control\Keyboard Layouts";
    const string HotKeysKey = @"Control Panel\Input Method\Hot Keys";

    /// <summary>
    /// The signature the library export is called through after DllInvoke resolves it.
    /// </summary>
    delegate uint LoadKeyboardLayoutFunction(string klid, uint flags);

    [Fact]
    public void CtrlShift0IsBoundToTheGoing9Layout()
    {
        // Starts from no hot keys at all, so the entry numbers checked below are known.
        Registry.CurrentUser.DeleteSubKeyTree(HotKeysKey, false);
        try
        {
            // A layout whose Ime File is going9.ime; the lookup below asks for "GOING9.IME" and
            // still finds it, so case is ignored.
            using (var layout = Registry.LocalMachine.CreateSubKey(LayoutsKey + @"\E0200404"))
                layout.SetValue("Ime File", "going9.ime");
            // Another hot key entry that targets the same four bytes that the lookup returns for
            // the layout.
            using (var other = Registry.CurrentUser.CreateSubKey(HotKeysKey + @"\00000100"))
            {
                other.SetValue("Key Modifiers", new byte[] { 0x02, 0xC0, 0, 0 });
                other.SetValue("Virtual Key", new byte[] { 0x20, 0, 0, 0 });
                other.SetValue("Target IME", new byte[] { 0x04, 0x04, 0x20, 0xE0 });
            }
            var hotkey = new Go9Hotkey();
            string id = "";
            byte[] reversed = null;
            Assert.True(hotkey.GetAsianImeKeyboardLayout("GOING9.IME", ref id, ref reversed));
            Assert.Equal("E0200404", id, ignoreCase: true);
            // The ref arguments receive the layout's key name and the four bytes that hot key
            // entries use to target it.
            Assert.Equal(new byte[] { 0x04, 0x04, 0x20, 0xE0 }, reversed);

            // A new entry, numbered after the last one; the other hot key no longer targets it.
            Assert.True(hotkey.SetHotkey_CtrlShift0());
            using (var hotKeys = Registry.CurrentUser.OpenSubKey(HotKeysKey))
            {
                Assert.Equal(new[] { "00000100", "00000101" }, hotKeys.GetSubKeyNames().OrderBy(n => n));
                // The other entry's Target IME is replaced by four zero bytes.
                Assert.Equal(new byte[4], hotKeys.OpenSubKey("00000100").GetValue("Target IME"));
                var bound = hotKeys.OpenSubKey("00000101");
                Assert.Equal(new byte[] { 0x06, 0xC0, 0, 0 }, bound.GetValue("Key Modifiers"));
                Assert.Equal(new byte[] { 0x30, 0, 0, 0 }, bound.GetValue("Virtual Key"));
                // The new entry targets the bytes returned by the lookup.
                Assert.Equal(reversed, bound.GetValue("Target IME"));
            }
            // The existing Ctrl+Shift+0 entry is bound again.
            Assert.True(hotkey.SetHotkey_CtrlShift0());
            using (var hotKeys = Registry.CurrentUser.OpenSubKey(HotKeysKey))
            {
                // Still two entries: the second call reuses 00000101 instead of adding another.
                Assert.Equal(2, hotKeys.SubKeyCount);
                Assert.Equal(reversed, hotKeys.OpenSubKey("00000101").GetValue("Target IME"));
            }

            Registry.LocalMachine.DeleteSubKeyTree(LayoutsKey + @"\E0200404");
            // With the layout entry gone, both the lookup and the binding return false.
            Assert.False(hotkey.GetAsianImeKeyboardLayout("GOING9.IME", ref id, ref reversed));
            Assert.False(hotkey.SetHotkey_CtrlShift0());
        }
        finally
        {
            // The false argument keeps cleanup from throwing when a key was already removed.
            Registry.LocalMachine.DeleteSubKeyTree(LayoutsKey + @"\E0200404", false);
            Registry.CurrentUser.DeleteSubKeyTree(HotKeysKey, false);
        }
    }

    [Fact]
    public void DllInvokeCallsTheExportsOfALoadedLibrary()
    {
        // Loads a library from the install folder; a handle of zero would mean the load failed.
        using (var library = new DllInvoke(Path.Combine(Go9.GetGoing9InstallDir(), "libuser32.so")))
        {
            Assert.NotEqual(IntPtr.Zero, library.hLib);
            // Invoke resolves an export by name and returns it as a delegate of the given type; an
            // unknown export gives null.
            var load = (LoadKeyboardLayoutFunction)library.Invoke("LoadKeyboardLayout", typeof(LoadKeyboardLayoutFunction));
            Assert.Equal(0xE0200404u, load("E0200404", 0));
            Assert.Null(library.Invoke("NoSuchExport", typeof(LoadKeyboardLayoutFunction)));
        }
        // A library that does not exist leaves hLib at zero instead of throwing.
        using (var missing = new DllInvoke(Path.Combine(Go9.GetGoing9InstallDir(), "libmissing.so")))
            Assert.Equal(IntPtr.Zero, missing.hLib);
    }

    /// <summary>
    /// Polls up to 100 times, 100 ms apart (about 10 seconds), until the log has count lines;
    /// returns an empty array if it never appears.
    /// </summary>
    static string[] WaitForLines(string log, int count)
    {
        for (int i = 0; i < 100 && (!File.Exists(log) || File.ReadAllLines(log).Length < count); i++)
            Thread.Sleep(100);
        return File.Exists(log) ? File.ReadAllLines(log) : new string[0];
    }

    [Fact]
    public void HelperProgramsStartWithTheirArgumentsAndFolders()
    {
        // The trailing slash is trimmed so the paths joined in the expected lines match.
        string install = Go9.GetGoing9InstallDir().TrimEnd('/');
        string helper = Path.Combine(install, "helper.sh");
        string log = Path.Combine(Path.GetTempPath(), "helper-" + Guid.NewGuid().ToString("N") + ".log");
        string onPath = Path.Combine(Path.GetTempPath(), "helper-" + Guid.NewGuid().ToString("N"));
        // Launched programs get this variable from this process's environment; the test expects
        // each to write to that file.
        Environment.SetEnvironmentVariable("HELPER_LOG", log);
        Directory.CreateDirectory(onPath);
        // The extra folder goes first on PATH, so the system program names below resolve to the
        // helper copies.
        Environment.SetEnvironmentVariable("PATH", onPath + ":" + Environment.GetEnvironmentVariable("PATH"));
        // With yasaCS.exe absent, CallOfflineLearning starts nothing, so after half a second no
        // log exists.
        File.Delete(Path.Combine(install, "yasaCS.exe"));

        ExternalApplication.CallOfflineLearning();
        Thread.Sleep(500);
        Assert.False(File.Exists(log));

        Directory.CreateDirectory(Path.Combine(install, "Going8to9AP"));
        Directory.CreateDirectory(Path.Combine(install, "Reg"));
        foreach (string name in new[] { "Go9ManualAddIme.exe", "Going8to9AP/Going8to9.exe", "Reg/IQ_RegsterAP.exe", "OVPreferences.exe", "yasaCS.exe", "LORVOMEX_Keyboard.exe" })
            File.Copy(helper, Path.Combine(install, name), true);
        foreach (string name in new[] { "explorer.exe", "iexplore.exe", "RunDll32" })
            File.Copy(helper, Path.Combine(onPath, name), true);
        // reg.exe goes into the current directory rather than the install folder.
        File.Copy(helper, Path.Combine(Environment.CurrentDirectory, "reg.exe"), true);

        ExternalApplication.CallGo9ManualAddImeAP("/reset", true, false);
        ExternalApplication.CallGoing8To9AP("/auto");
        ExternalApplication.CallRegisterAP("/reg");
        ExternalApplication.CallCustomerServiceAP(true);
        ExternalApplication.CallPreferencesAP(true, true);
        ExternalApplication.CallOfflineLearning();
        ExternalApplication.CallVirtualKeyboard();
        ExternalApplication.CallOS_ExplorerAp("/select");
        ExternalApplication.OpenWebBrowser("http://localhost/");
        ExternalApplication.CallOS_RunDll32AP("shell32.dll", true);
        Assert.True(ExternalApplication.CallOS_RegAp("add key"));
        string madeFolder = Path.Combine(onPath, "made");
        ExternalApplication.CallOS_MkDirAp(madeFolder);

        string cwd = Environment.CurrentDirectory.TrimEnd('/');
        // Each line is program name, arguments and working folder separated by "|"; the programs
        // of the install folder start in it or its subfolder, the others in the current directory.
        var expected = new[]
        {
            "Go9ManualAddIme.exe|/reset|" + cwd,
            "Going8to9.exe|/auto|" + install + "/Going8to9AP",
            "IQ_RegsterAP.exe|/reg|" + install + "/Reg",
            "IQ_RegsterAP.exe|/cust|" + install + "/Reg",
            "OVPreferences.exe|/init|" + install + "/Reg",
            "yasaCS.exe||" + install,
            "LORVOMEX_Keyboard.exe||" + install,
            "explorer.exe|/select|" + cwd,
            "iexplore.exe|http://localhost/|" + cwd,
            "RunDll32|shell32.dll|" + cwd,
            "reg.exe|add key|" + cwd,
            "reg.exe|add key|" + cwd,
        };
        // The programs run at the same time and may log in any order, so both sides are sorted
        // before comparing.
        Assert.Equal(expected.OrderBy(l => l), WaitForLines(log, expected.Length).OrderBy(l => l));
        // The folder is made by a started process, so its existence is polled for up to 5 seconds.
        for (int i = 0; i < 50 && !Directory.Exists(madeFolder); i++)
            Thread.Sleep(100);
        Assert.True(Directory.Exists(madeFolder));
    }
}
