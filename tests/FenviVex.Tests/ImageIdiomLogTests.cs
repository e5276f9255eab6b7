/*
 * Tests of the status bar icons, the idiom file and its search, and the error log. Skin folders
 * are made under the install folder's Skin with one solid colour per 27x27 PNG, so a pixel's
 * colour shows which icon was drawn where and whether it came from the skin. IdiomController is
 * tested both on a file written by IDMFileHandler and on lists cached in memory, including the
 * paged search. The log test reads only what it appended to going9.log, so earlier entries don't
 * matter.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;
using FenviVex;
using Xunit;

public class ImageIdiomLogTests
{
    /// <summary>
    /// A new skin folder under the install folder's Skin, with a 27x27 PNG of one colour for
    /// each file name given.
    /// </summary>
    static string NewSkin(params KeyValuePair<string, Color>[] icons)
    {
        // A GUID in the skin name keeps each test's skin folder apart, including from cached icons
        // of other skins.
        string skin = "skin" + Guid.NewGuid().ToString("N");
        string folder = Path.Combine(Go9.GetGoing9InstallDir(), "Skin", skin);
        Directory.CreateDirectory(folder);
        foreach (var icon in icons)
            using (var bitmap = new Bitmap(27, 27))
            {
                using (var graphics = Graphics.FromImage(bitmap))
                    graphics.Clear(icon.Value);
                // Each icon is saved under its own file name in the skin folder.
                bitmap.Save(Path.Combine(folder, icon.Key), ImageFormat.Png);
            }
        return skin;
    }

    /// <summary>
    /// Pairs an icon file name with the colour NewSkin fills it with.
    /// </summary>
    static KeyValuePair<string, Color> Icon(string file, Color colour)
    {
        return new KeyValuePair<string, Color>(file, colour);
    }

    [Fact]
    public void StatusItemOrderFallsBackToTheDefaultOnABadEntry()
    {
        // Entries are indexes into the status items: "3,,1,0" gives OutputType, ZhEn and Logo,
        // with the empty entry contributing nothing.
        Assert.Equal("OutputType,ZhEn,Logo", string.Join(",", IconProvider.GetStatusItemList("3,,1,0")));
        // A non-numeric entry or an out-of-range index such as 11 makes the whole list fall back
        // to the default of 10 items.
        Assert.Equal(10, IconProvider.GetStatusItemList("1,x").Count);
        Assert.Equal(10, IconProvider.GetStatusItemList("1,11").Count);
        // Index 7 is IMEType; -1 and 42 give Undefined.
        Assert.Equal(IconProvider.StatusItem.IMEType, IconProvider.GetStatusItemByIndex("7"));
        Assert.Equal(IconProvider.StatusItem.Undefined, IconProvider.GetStatusItemByIndex("-1"));
        Assert.Equal(IconProvider.StatusItem.Undefined, IconProvider.GetStatusItemByIndex(42u));
    }

    [Fact]
    public void StatusBarIconComesFromTheSkinElseTheResourcesAndIsCached()
    {
        string skin = NewSkin(Icon("NewCH.png", Color.Red));
        string install = Go9.GetGoing9InstallDir();
        Bitmap fromSkin = IconProvider.GetStatusBarIcon(skin, install, IconProvider.StatusBarIconInfo.NewCH);
        Assert.Equal(27, fromSkin.Width);
        Assert.Equal(Color.Red.ToArgb(), fromSkin.GetPixel(5, 5).ToArgb());
        Assert.Same(fromSkin, IconProvider.GetStatusBarIcon(skin, install, IconProvider.StatusBarIconInfo.NewCH));

        // The placeholder of NewEn_U, and NotFoundImg for NewLogo1, which has no NewLogo1_U.
        Assert.Equal(1, IconProvider.GetStatusBarIcon(skin, install, IconProvider.StatusBarIconInfo.NewEn).Width);
        Assert.Equal(1, IconProvider.GetStatusBarIcon(skin, install, IconProvider.StatusBarIconInfo.NewLogo1).Width);
        // Both properties give an image without any skin.
        Assert.NotNull(IconProvider.GetCopyRightImage);
        Assert.NotNull(IconProvider.GetDefaultCaretBg);
    }

    [Fact]
    public void StatusBarImageDrawsTheSkinsIconsAtTheirSlots()
    {
        string skin = NewSkin(Icon("NewLogo.png", Color.Red), Icon("NewCH.png", Color.Lime),
                              Icon("NewOption.png", Color.Blue), Icon("NewBackground.png", Color.Yellow));
        var items = new List<IconProvider.StatusItem> { IconProvider.StatusItem.EndButton, IconProvider.StatusItem.Logo, IconProvider.StatusItem.ZhEn };
        Bitmap image = IconProvider.GetIMEStatusBarImage(items, skin);
        // The image is 378 by 40 whatever the number of listed items.
        Assert.Equal(new Size(378, 40), image.Size);
        // Slot 0 stays empty; then Logo, ZhEn, Preference and EndButton, 27 pixels apart, 3 in.
        Assert.Equal(0, image.GetPixel(13, 13).A);
        // Slot n starts at x = 3 + 27n, so slot 1 covers 30 to 56 and x = 41 falls in it; 68, 95
        // and 122 fall in slots 2, 3 and 4, and 140 lies past slot 4. EndButton is listed first
        // yet drawn last.
        Assert.Equal(Color.Red.ToArgb(), image.GetPixel(41, 13).ToArgb());
        Assert.Equal(Color.Lime.ToArgb(), image.GetPixel(68, 13).ToArgb());
        Assert.Equal(Color.Blue.ToArgb(), image.GetPixel(95, 13).ToArgb());
        Assert.Equal(Color.Yellow.ToArgb(), image.GetPixel(122, 13).ToArgb());
        Assert.Equal(0, image.GetPixel(140, 13).A);

        // With an empty skin name the Logo slot stays transparent.
        Assert.Equal(0, IconProvider.GetIMEStatusBarImage(items, "").GetPixel(41, 13).A);
    }

    [Fact]
    public void IdiomFileIsScrambledAndLoadsBack()
    {
        string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".idm");
        // Each idiom is written with a trailing NUL character.
        Assert.True(new IDMFileHandler().SaveIMDFile(file, new List<string> { "一心一意\0", "三心二意\0" }));
        byte[] raw = File.ReadAllBytes(file);
        // The first four bytes hold the number of entries, here 2.
        Assert.Equal(2, BitConverter.ToInt32(raw, 0));
        // From byte 8 on, the text is not readable as written, so the file is not stored as plain
        // text.
        Assert.DoesNotContain("一心一意", Encoding.Default.GetString(raw, 8, raw.Length - 8));

        using (var idioms = new IdiomController())
        {
            // Loading drops the trailing NULs and yields one empty string after the two idioms; a
            // missing file gives an empty list.
            Assert.Equal(new[] { "一心一意", "三心二意", "" }, idioms.LoadIdiomData(file));
            Assert.Empty(idioms.LoadIdiomData(file + ".missing"));
        }
    }

    [Fact]
    public void CachedIdiomsAreFoundByCharacterAndPosition()
    {
        using (var idioms = new IdiomController())
        {
            // Caching an empty list returns false.
            Assert.False(idioms.CacheDictionary(new List<string>()));
            Assert.True(idioms.CacheDictionary(new List<string> { "一心一意", "三心二意", "心" }));
            // The result starts with a header naming the position and character, then every cached
            // idiom with that character at that 1-based position; 一 is both the 1st and 3rd
            // character of 一心一意.
            Assert.Equal(new[] { "第1字為:一", "一心一意" }, idioms.SearchCacheDictionary("一", 1));
            Assert.Equal(new[] { "第3字為:一", "一心一意" }, idioms.SearchCacheDictionary("一", 3));
            Assert.Equal(new[] { "第2字為:心", "一心一意", "三心二意" }, idioms.SearchCacheDictionary("心", 2));
            Assert.Equal(new[] { "第4字為:意", "一心一意", "三心二意" }, idioms.SearchCacheDictionary("意", 4));
            // Position 0, a position past the idioms' length, a search string of two characters,
            // or a character in no idiom all give an empty list.
            Assert.Empty(idioms.SearchCacheDictionary("一", 0));
            Assert.Empty(idioms.SearchCacheDictionary("一", 5));
            Assert.Empty(idioms.SearchCacheDictionary("一心", 1));
            Assert.Empty(idioms.SearchCacheDictionary("二", 1));
        }
    }

    [Fact]
    public void PagedSearchSplitsALongListAfterItsHeader()
    {
        using (var idioms = new IdiomController())
        {
            // 69 lines, each 甲 followed by a different character, so all match 甲 at position 1.
            var lines = Enumerable.Range(0, 69).Select(i => "甲" + (char)('乙' + i)).ToList();
            idioms.CacheDictionary(lines);
            var pages = idioms.SearchCacheDictionary(30, "甲", 1);
            Assert.Equal(new[] { 31, 31, 10 }, pages.Select(p => p.Count));
            Assert.Equal("第1字為:甲", pages[0][0]);
            Assert.Equal(lines[29], pages[0][30]);
            Assert.Equal(new[] { "", lines[30] }, pages[1].Take(2));
            Assert.Equal(new[] { "", lines[60] }, pages[2].Take(2));
            // A page size of 70, larger than the 69 matches, gives no pages at all.
            Assert.Empty(idioms.SearchCacheDictionary(70, "甲", 1));
        }
    }

    [Fact]
    public void ErrorLogEntriesAreAppendedToGoing9Log()
    {
        // The log lives in the per-user Going32 folder.
        string log = Path.Combine(Go9.GetAppDataGoing32Dir(), "going9.log");
        // Only the text appended after this length is read, so the test holds when the log already
        // has entries.
        long before = File.Exists(log) ? new FileInfo(log).Length : 0;
        FileLogController.WriteToErrLog("first action", new Exception("first fault"));
        FileLogController.WriteToErrLog("second action", new Exception("second fault"), "more one", "more two");
        string added;
        using (var stream = File.OpenRead(log))
        {
            stream.Seek(before, SeekOrigin.Begin);
            added = new StreamReader(stream, Encoding.UTF8).ReadToEnd();
        }
        Assert.Contains("執行動作:\tfirst action", added);
        Assert.Contains("錯誤訊息\t: first fault", added);
        Assert.Contains("執行動作:\tsecond action", added);
        // Extra messages follow the header each on its own line, then a ===== line; carriage
        // returns are dropped so either line ending passes.
        Assert.Contains("更多訊息\t\t:\nmore one\nmore two\n=====", added.Replace("\r", ""));
    }
}
