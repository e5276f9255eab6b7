using System;
using System.Collections.Generic;
using System.IO;
using System.Drawing;

namespace FenviVex
{
    /// <summary>
    /// Provides the imformation about Icon files.
    /// </summary>
    public class IconProvider
    {
        /// <summary>
        /// Represent the icons avaliable and their order in status bar(exclude EndButton).
        /// </summary>
        public const String DEFAULT_STATUS_ICON_ORDER = "0,1,2,3,4,5,6,7,8,9";

        /// <summary>
        /// Normal Skin Extension Name.
        /// </summary>
        public const String SKIN_EXT_NAME = "_U";

        /// <summary>
        /// Cache of status bar icons, keyed by the skin name followed by the icon name, e.g. "Blue"
        /// + "NewCH" gives "BlueNewCH". Entries are never removed, so a skin file added or changed
        /// after its first lookup is not seen until the process restarts. The same Bitmap is handed
        /// to every caller, so callers must not dispose it.
        /// </summary>
        private static Dictionary<String, Bitmap> m_ctrlImageBufferList;

        /// <summary>
        /// Get Version Info Information.
        /// </summary>
        public static Image GetCopyRightImage
        {
            get { return global::FenviVex.Properties.Resources.copyright10_U; }
        }

        /// <summary>
        /// Get DefaultCaretBg.
        /// </summary>
        public static Image GetDefaultCaretBg
        {
            get { return global::FenviVex.Properties.Resources.DefaultCaretBg; }
        }

        /// <summary>
        /// Indexes of Icons within the status bar.
        /// </summary>
        public enum StatusItem : uint
        {
            /// <summary>
            /// Logo/Logo1 icon, change according to Skin and Symbol.
            /// </summary>
            Logo = 0,
            /// <summary>
            /// CH/En icon.
            /// </summary>
            ZhEn = 1,
            /// <summary>
            /// Half/Full icon.
            /// </summary>
            EngFuHa = 2,
            /// <summary>
            /// Output Type icon, change according to outputMap.
            /// </summary>
            OutputType = 3,
            /// <summary>
            /// Symbol icon.
            /// </summary>
            Symbol = 4,
            /// <summary>
            /// TTSDoc/TTSTypeSyn icon.
            /// </summary>
            TTSDoc = 5,
            /// <summary>
            /// ShortCode icon.
            /// </summary>
            ShortCode = 6,
            /// <summary>
            /// Zhuyin/Cangjie/Hsu/Multi-Press/Bopo-(ET)/(EZ) icon.
            /// </summary>
            IMEType = 7,
            /// <summary>
            /// Preference icon.
            /// </summary>
            Preference = 8,
            /// <summary>
            /// EndingButton icon.
            /// </summary>
            EndButton = 9,
            /// <summary>
            /// This index represent the index of unknown icon.
            /// </summary>
            Undefined = 99,
        }

        /// <summary>
        /// Indexes of Icons within resource file.
        /// </summary>
        public enum StatusBarIconInfo
        {
            /// <summary>
            /// NewLogo.
            /// </summary>
            NewLogo,
            /// <summary>
            /// NewLogo1.
            /// </summary>
            NewLogo1,
            /// <summary>
            /// NewBackground.
            /// </summary>
            NewBackground,
            /// <summary>
            /// NewCH.
            /// </summary>
            NewCH,
            /// <summary>
            /// NewEn.
            /// </summary>
            NewEn,
            /// <summary>
            /// NewTrad.
            /// </summary>
            NewTrad,
            /// <summary>
            /// NewSimp.
            /// </summary>
            NewSimp,
            /// <summary>
            /// NewOption.
            /// </summary>
            NewOption,
            /// <summary>
            /// NewSymbol.
            /// </summary>
            NewSymbol,
            /// <summary>
            /// NewShortCode.
            /// </summary>
            NewShortCode,
            /// <summary>
            /// NewHalf.
            /// </summary>
            NewHalf,
            /// <summary>
            /// NewFull.
            /// </summary>
            NewFull,
            /// <summary>
            /// NewZhuyin.
            /// </summary>
            NewZhuyin,
            /// <summary>
            /// NewCangjie.
            /// </summary>
            NewCangjie,
            /// <summary>
            /// NewHsu.
            /// </summary>
            NewHsu,
            /// <summary>
            /// NewST.
            /// </summary>
            NewST,
            /// <summary>
            /// NewHen.
            /// </summary>
            NewHen,
            /// <summary>
            /// NewTon.
            /// </summary>
            NewTon,
            /// <summary>
            /// NewEten.
            /// </summary>
            NewEten,
            /// <summary>
            /// NewEten26.
            /// </summary>
            NewEten26,
            /// <summary>
            /// NewOutput_TradTon.
            /// </summary>
            NewOutput_TradTon,
            /// <summary>
            /// NewOutput_TradHan.
            /// </summary>
            NewOutput_TradHan,
            /// <summary>
            /// NewOutput_TradZh.
            /// </summary>
            NewOutput_TradZh,
            /// <summary>
            /// NewOutput_SimpTon.
            /// </summary>
            NewOutput_SimpTon,
            /// <summary>
            /// NewOutput_SimpHan.
            /// </summary>
            NewOutput_SimpHan,
            /// <summary>
            /// NewOutput_SimpZh.
            /// </summary>
            NewOutput_SimpZh,
            /// <summary>
            /// NewTTSDoc.
            /// </summary>
            NewTTSDoc,
            /// <summary>
            /// NewTTSTypeSyn.
            /// </summary>
            NewTTSTypeSyn,
            /// <summary>
            /// NewOutput_Braille.
            /// </summary>
            NewOutput_Braille,
            /// <summary>
            /// NewOutput_Zhuyin.
            /// </summary>
            NewOutput_Zhuyin,
            /// <summary>
            /// NewOutput_Ton.
            /// </summary>
            NewOutput_Ton,
            /// <summary>
            /// NewOutput_Han.
            /// </summary>
            NewOutput_Han,
            /// <summary>
            /// NewSuCheng.
            /// </summary>
            NewSuCheng,
            /// <summary>
            /// NewOutput_TradTon_O.
            /// </summary>
            NewOutput_TradTon_O,
            /// <summary>
            /// NewOutput_TradHan_O.
            /// </summary>
            NewOutput_TradHan_O,
            /// <summary>
            /// NewOutput_TradZh_O.
            /// </summary>
            NewOutput_TradZh_O,
            /// <summary>
            /// NewOutput_SimpTon_O.
            /// </summary>
            NewOutput_SimpTon_O,
            /// <summary>
            /// NewOutput_SimpHan_O.
            /// </summary>
            NewOutput_SimpHan_O,
            /// <summary>
            /// NewOutput_SimpZh_O.
            /// </summary>
            NewOutput_SimpZh_O,
            /// <summary>
            /// NewTTSDoc_O.
            /// </summary>
            NewTTSDoc_O,
            /// <summary>
            /// NewTTSTypeSyn_O.
            /// </summary>
            NewTTSTypeSyn_O,
            /// <summary>
            /// NewOutput_Braille_O.
            /// </summary>
            NewOutput_Braille_O,
            /// <summary>
            /// NewLogo_O.
            /// </summary>
            NewLogo_O,
            /// <summary>
            /// NewLogo1_O.
            /// </summary>
            NewLogo1_O,
            /// <summary>
            /// NewBackground_O.
            /// </summary>
            NewBackground_O,
            /// <summary>
            /// NewCH_O.
            /// </summary>
            NewCH_O,
            /// <summary>
            /// NewEn_O.
            /// </summary>
            NewEn_O,
            /// <summary>
            /// NewTrad_O.
            /// </summary>
            NewTrad_O,
            /// <summary>
            /// NewSimp_O.
            /// </summary>
            NewSimp_O,
            /// <summary>
            /// NewOption_O.
            /// </summary>
            NewOption_O,
            /// <summary>
            /// NewSymbol_O.
            /// </summary>
            NewSymbol_O,
            /// <summary>
            /// NewShortCode_O.
            /// </summary>
            NewShortCode_O,
            /// <summary>
            /// NewHalf_O.
            /// </summary>
            NewHalf_O,
            /// <summary>
            /// NewFull_O.
            /// </summary>
            NewFull_O,
            /// <summary>
            /// NewZhuyin_O.
            /// </summary>
            NewZhuyin_O,
            /// <summary>
            /// NewCangjie_O.
            /// </summary>
            NewCangjie_O,
            /// <summary>
            /// NewHsu_O.
            /// </summary>
            NewHsu_O,
            /// <summary>
            /// NewST_O.
            /// </summary>
            NewST_O,
            /// <summary>
            /// NewHen_O.
            /// </summary>
            NewHen_O,
            /// <summary>
            /// NewTon_O.
            /// </summary>
            NewTon_O,
            /// <summary>
            /// NewEten_O.
            /// </summary>
            NewEten_O,
            /// <summary>
            /// NewEten26_O.
            /// </summary>
            NewEten26_O,
            /// <summary>
            /// NewOutput_Zhuyin_O.
            /// </summary>
            NewOutput_Zhuyin_O,
            /// <summary>
            /// NewOutput_Ton_O.
            /// </summary>
            NewOutput_Ton_O,
            /// <summary>
            /// NewOutput_Han_O.
            /// </summary>
            NewOutput_Han_O,
            /// <summary>
            /// NewSuCheng_O.
            /// </summary>
            NewSuCheng_O,
            /// <summary>
            /// UndefineIconInfo.
            /// </summary>
            UndefineIconInfo,
        }

        #region Public Methods Get
        /// <summary>
        /// Get StatusItem By StatusBar Index String.
        /// </summary>
        /// <param name="Itemindex">the index of status bar were converted from the setting value of status bar order.</param>
        /// <returns>StatusItem of StatusBar Index.</returns>
        public static StatusItem GetStatusItemByIndex(String Itemindex)
        {
            // Text that is not a non-negative whole number, such as "-1", "a" or "", gives
            // Undefined rather than throwing.
            uint iIndex = 0;
            if (UInt32.TryParse(Itemindex, out iIndex))
            {
                return GetStatusItemByIndex(iIndex);
            }
            else
            {
                return StatusItem.Undefined;
            }
        }
        /// <summary>
        /// Get StatusItem By StatusBar Index.
        /// </summary>
        /// <param name="index">the index of status bar were converted from the setting value of status bar order.</param>
        /// <returns>StatusItem of StatusBar Index.</returns>
        public static StatusItem GetStatusItemByIndex(uint index)
        {
            // IsDefined needs a value of the enum's underlying type, which is why this overload
            // takes uint. Any value from 10 to 98, or above 99, gives Undefined, and 99 itself is
            // Undefined by value.
            if (Enum.IsDefined(typeof(StatusItem), index) == true)
            {
                return (StatusItem)index;
            }
            else
            {
                return StatusItem.Undefined;
            }
        }

        /// <summary>
        /// Get the list of Status Bar Items by setting status bar order.
        /// </summary>
        /// <param name="statusInfo">the setting of status bar order.</param>
        /// <returns>the list of StatusItems.</returns>
        public static List<StatusItem> GetStatusItemList(String statusInfo)
        {
            // One bad entry replaces the whole order with DEFAULT_STATUS_ICON_ORDER; a partly
            // valid setting is never kept. Empty entries, as in "0,,1", are dropped and duplicates
            // are kept. An empty string yields an empty list without a reset, and a null string
            // throws at Split.
            String[] items;
            int index = -1;
            Boolean isReset = false;
            //Check item
            items = statusInfo.Split(new Char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (String item in items)
            {
                try
                {
                    if (int.TryParse(item, out index))
                    {
                        // The upper bound is EndButton (9), so "10" and "99" (Undefined) trigger a
                        // reset.
                        if (index > (int)StatusItem.EndButton || index < 0)
                        {
                            isReset = true;
                            break;
                        }
                    }
                    else
                    {
                        isReset = true;
                        break;
                    }
                }
                catch (Exception)
                {
                    isReset = true;
                    break;
                }
            }
            if (isReset == true)
            {
                statusInfo = DEFAULT_STATUS_ICON_ORDER;
                items = statusInfo.Split(new Char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            }           
            // CreateStatusItem uses int.Parse, so it relies on every entry having passed the
            // checks above or coming from the default order.
            return CreateStatusItem(items);
        }

        /// <summary>
        /// Get StatusBar Icon.
        /// </summary>
        /// <param name="skinName">File name of Skin.</param>
        /// <param name="go9InstallPath">Path of installation directory of Going9.</param>
        /// <param name="sbIconInfo">Resource icon information enum value.</param>
        /// <returns>The status bar icon.</returns>
        public static Bitmap GetStatusBarIcon(String skinName, String go9InstallPath, StatusBarIconInfo sbIconInfo)
        {
            // Lookup order is the cache, then Skin\<skinName>\<icon name>.png under the install
            // path, then the embedded resource. Whichever is found is cached, including the
            // resource fallback.
            Bitmap result = null;
            
            //Create icon buffer
            if (m_ctrlImageBufferList == null)
            {
                m_ctrlImageBufferList = new Dictionary<String, Bitmap>(32);
            }
            //Search buffer
            if (m_ctrlImageBufferList.TryGetValue(skinName + sbIconInfo.ToString(), out result) == false)
            {
                // The file name is the StatusBarIconInfo member name. Renaming a member breaks
                // this lookup and the resource lookup, which uses the same name plus
                // SKIN_EXT_NAME.
                FileInfo fInfo = new FileInfo(Path.Combine(go9InstallPath, "Skin", skinName, sbIconInfo.ToString() + ".png"));
                if (fInfo.Exists == false)
                {//Get resource icon                    
                    result = GetStatusBarIconFromResource(sbIconInfo);
                }
                else
                {
                    // A Bitmap built from a file keeps that file open while the Bitmap lives, and
                    // cached bitmaps live as long as the process.
                    result = new Bitmap(fInfo.FullName);
                }
                //Save to buffer
                m_ctrlImageBufferList.Add(skinName + sbIconInfo.ToString(), result);
                fInfo = null;
            }
            return result;
        }

        /// <summary>
        /// Get the icons Image of status bar by skin. 
        /// </summary>
        /// <param name="itemList">the list of StatusItems.</param>
        /// <param name="stringSkinStyle">the full name of skin.</param>
        /// <returns>the icons image of status bar.</returns>
        public static Bitmap GetIMEStatusBarImage(List<IconProvider.StatusItem> itemList, String stringSkinStyle)
        {
            // The output canvas is 378x40, and an empty or null skin name returns it blank. Any
            // failure below, such as a missing skin file, is swallowed and also returns a blank
            // canvas, because the icon strip is only copied onto it at the end.
            Bitmap statusBarImage = new Bitmap(378, 40);
            if (String.IsNullOrEmpty(stringSkinStyle) == true)
            {
                return statusBarImage;
            }
            try
            {
                String skinName = stringSkinStyle;
                String path = Go9.GetGoing9InstallDir();
                // A strip of twelve 27-pixel slots (12 x 27 = 324). Unlike GetStatusBarIcon, icons
                // are read straight from the skin folder, with no cache and no resource fallback.
                Bitmap statusIcons = new Bitmap(324, 27);
                Rectangle srcRec = new Rectangle(0, 0, 27, 27);
                Rectangle destRec = new Rectangle(0, 0, 27, 27);
                Graphics graphics = Graphics.FromImage(statusIcons);
                Image icon = null;
                // This is overwritten before any draw. drawingCount is incremented before each
                // position is worked out, so slot 0 stays empty and the first icon lands at x = 1
                // * 27 + 1 = 28, the second at 55.
                destRec = new Rectangle(1, 0, 27, 27);
                Boolean isEndButtonExecuted = false;
                int drawingCount = 0;
                //Draw the icons selected
                foreach (StatusItem item in itemList)
                {
                    switch (item)
                    {
                        // EndButton and Preference are skipped here and drawn after the listed
                        // icons, Preference first, whatever their place in itemList. For EndButton
                        // only its presence in the list matters.
                        case StatusItem.EndButton:
                            isEndButtonExecuted = true;
                            break;
                        case StatusItem.Preference:
                            break;
                        default:
                            drawingCount += 1;
                            destRec = new Rectangle((drawingCount * 27) + 1, 0, 27, 27);
                            switch (item)
                            {
                                case StatusItem.Logo:
                                case StatusItem.ZhEn:
                                case StatusItem.EngFuHa:
                                case StatusItem.OutputType:
                                case StatusItem.Symbol:
                                case StatusItem.TTSDoc:
                                case StatusItem.ShortCode:
                                case StatusItem.IMEType:
                                    if (icon != null) icon.Dispose();
                                    icon = Bitmap.FromFile(Path.Combine(path, "Skin", skinName, IconProvider.GetStatusBarIconFileName(item)));
                                    break;
                            }
                            if (icon != null)
                            {
                                graphics.DrawImage(icon, destRec, srcRec, GraphicsUnit.Pixel);
                            }
                            break;
                    }
                }
                //draw Preference item
                drawingCount += 1;
                // Preference is drawn even when itemList does not contain it.
                destRec = new Rectangle((drawingCount * 27) + 1, 0, 27, 27);
                if (icon != null) icon.Dispose();
                icon = Bitmap.FromFile(Path.Combine(path, "Skin", skinName, IconProvider.GetStatusBarIconFileName(IconProvider.StatusItem.Preference)));
                graphics.DrawImage(icon, destRec, srcRec, GraphicsUnit.Pixel);
                if (isEndButtonExecuted == true)
                {
                    //draw EndButton
                    drawingCount += 1;
                    // EndButton is 21 pixels wide, so the 27x27 source is squeezed into a 21x27
                    // target. With all eight other icons listed it starts at x = 10 * 27 + 1 = 271
                    // and ends at 292, inside the 324 strip. Anything placed past 324 by duplicate
                    // entries is clipped.
                    destRec = new Rectangle((drawingCount * 27) + 1, 0, 21, 27);
                    icon.Dispose();
                    icon = Bitmap.FromFile(Path.Combine(path, "Skin", skinName, IconProvider.GetStatusBarIconFileName(IconProvider.StatusItem.EndButton)));
                    graphics.DrawImage(icon, destRec, srcRec, GraphicsUnit.Pixel);
                }
                // Attach statusIcons to background with offset (3,3)
                graphics.Dispose();
                icon.Dispose();
                graphics = Graphics.FromImage(statusBarImage);
                // The strip sits 3 pixels in from the top-left corner of the canvas.
                graphics.DrawImage(statusIcons, 3, 3);
                graphics.Dispose();
                statusIcons.Dispose();
            }
            catch
            {
                
            }
            return statusBarImage;
        }

        /// <summary>
        /// Depending on the StatusItem and it's position to get the correct file name.
        /// </summary>
        /// <param name="sItem">the item of the icon of  status bar.</param>
        /// <returns>the file name of status bar item.</returns>
        private static String GetStatusBarIconFileName(IconProvider.StatusItem sItem)
        {
            // Each item maps to one fixed file, e.g. ZhEn always to NewCH and never NewEn, and
            // EndButton to NewBackground.png.
            switch (sItem)
            {
                case StatusItem.Logo:
                    return "NewLogo.png";
                case StatusItem.ZhEn:
                    return "NewCH.png";
                case StatusItem.EngFuHa:
                    return "NewHalf.png";
                case StatusItem.OutputType:
                    return "NewTrad.png";
                case StatusItem.Symbol:
                    return "NewSymbol.png";
                case StatusItem.TTSDoc:
                    return "NewTTSDoc.png";
                case StatusItem.ShortCode:
                    return "NewShortCode.png";
                case StatusItem.IMEType:
                    return "NewZhuyin.png";
                case StatusItem.Preference:
                    return "NewOption.png";
                case StatusItem.EndButton:
                    return "NewBackground.png";
                default:
                    return "";
            }
        }

        /// <summary>
        /// Get StatusBar Icon From Resource.
        /// </summary>
        /// <param name="sbIconInfo">Resource icon information enum value.</param>
        /// <returns>Skin image of status bar in resource.</returns>
        private static Bitmap GetStatusBarIconFromResource(StatusBarIconInfo sbIconInfo)
        {
            // Always returns an image. NotFoundImg is used when the resource is missing and also
            // when the lookup or the Bitmap cast throws. Exceptions are logged and never rethrown.
            object obj;
            Bitmap img = null;

            try
            {
                // The resource name is the member name plus "_U", e.g. NewCH becomes NewCH_U.
                obj = global::FenviVex.Properties.Resources.ResourceManager.GetObject(sbIconInfo.ToString() + SKIN_EXT_NAME, global::FenviVex.Properties.Resources.Culture);
                if (obj == null)
                {
                    obj = global::FenviVex.Properties.Resources.NotFoundImg;
                }
                img = (Bitmap)obj;
            }
            catch (Exception ex)
            {
                /// 【注意】 此處例外無法拋出給呼叫者處理 會導致 OVK 無法輸入 會再次啟動
                FileLogController.WriteToErrLog("GetStatusBarIconFromResource", ex);
                img = global::FenviVex.Properties.Resources.NotFoundImg;
            }
            return img;
        }

        #endregion

        /// <summary>
        /// Convert the index of data source to the list of StatusItem.
        /// </summary>
        /// <param name="items">the array of string.</param>
        /// <returns>the list of StatusItem.</returns>
        private static List<StatusItem> CreateStatusItem(string[] items)
        {
            List<StatusItem> list = new List<StatusItem>();

            StatusItem status;
            foreach (String item in items)
            {
                status = (StatusItem)int.Parse(item);
                list.Add(status);
            }
            return list;
        }
    }
}
