/*
 * Reads display and launch settings from an INI file named after the running executable and
 * switches a named display device to a stored mode. It then starts a configured program with this
 * program's own arguments, waits for it, and can restore the display's registry-stored mode
 * afterwards. Run calls intLoadConfig first, which fills the static uCommonConfig that Run then
 * reads. The stored mode is a semicolon-separated text in the DataToString layout, which
 * StringToData turns back into a DEVMODE passed to the ANSI User32 entry points declared here.
 */
using System;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace ALSMC
{
    #region API

    /// <summary>
    /// Groups the Win32 display constants, the P/Invoke declarations, the structs they marshal and
    /// the text conversion pair for DEVMODE; only the two conversion methods need an instance.
    /// </summary>
    public class ScreenResoulutionAPI
    {
        //EnumDisplaySettingsÇÃdwflag
        public const int DISPLAY_DEVICE_ATTACHED_TO_DESKTOP = 0x1;
        public const int DISPLAY_DEVICE_MULTI_DRIVER = 0x2;
        public const int DISPLAY_DEVICE_PRIMARY_DEVICE = 0x4;
        public const int DISPLAY_DEVICE_VGA = 0x10;

        /// <summary>
        /// These go in the iModeNum argument of EnumDisplaySettings in place of a mode index; Run
        /// uses the registry value to read back the mode it restores.
        /// </summary>
        public const int ENUM_CURRENT_SETTINGS = -1;
        public const int ENUM_REGISTRY_SETTINGS = -2;

        //DEVMODEÇÃÉÅÉìÉoÇÃé¿ç€Ç…égópÇ≥ÇÍÇÈílÇ…ëŒÇ∑ÇÈErrCode
        public const int DM_BITSPERPEL = 0x40000;
        public const int DM_PELSWIDTH = 0x80000;
        public const int DM_PELSHEIGHT = 0x100000;
        public const int DM_DISPLAYFLAGS = 0x200000;
        public const int DM_DISPLAYFREQUENCY = 0x400000;

        //DM_DISPLAYFLAGSÇÃíl
        public const int DM_GRAYSCALE = 0x1;
        public const int DM_INTERLACED = 0x2;

        //ChangeDisplaySettingsÇÃdwflagsÇÃíl
        public const int CDS_DYNAMICALLY = 0;
        public const int CDS_UPDATEREGISTRY = 0x1;
        public const int CDS_TEST = 0x2;
        public const int CDS_FULLSCREEN = 0x4;
        public const int CDS_GLOBAL = 0x8;
        public const int CDS_SET_PRIMARY = 0x10;
        public const int CDS_NORESET = 0x10000000;
        public const int CDS_RESET = 0x40000000;

        //ChangeDisplaySettingsÇÃstructÇÃlpDevModeÇÃíl
        public const int DISP_CHANGE_SUCCESSFUL = 0;
        public const int DISP_CHANGE_RESTART = 1;
        public const int DISP_CHANGE_FAILED = -1;
        public const int DISP_CHANGE_BADMODE = -2;
        public const int DISP_CHANGE_NOTUPDATED = -3;
        public const int DISP_CHANGE_BADFLAGS = -4;
        public const int DISP_CHANGE_BADPARAM = -5;

        //RECTÇÃíl
        public const int CCHFORMNAME = 32;
        public const int CCHDEVICENAME = 32;

        /// <summary>
        /// Fills lpDevMode with the mode selected by iModeNum for the named device and returns
        /// nonzero on success.
        /// </summary>
        [DllImport("User32.dll", EntryPoint = "EnumDisplaySettingsA", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        public static extern int EnumDisplaySettings([MarshalAs(UnmanagedType.LPStr)] string lpszDeviceName, int iModeNum, ref DEVMODE lpDevMode);

        [DllImport("User32.dll", EntryPoint = "ChangeDisplaySettingsA", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        public static extern int ChangeDisplaySettings(ref DEVMODE lpDevMode, int dwflags);

        /// <summary>
        /// Run always passes 0 for hWnd and lParam, so only the device name, the DEVMODE and
        /// dwflags matter.
        /// </summary>
        [DllImport("User32.dll", EntryPoint = "ChangeDisplaySettingsExA", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        public static extern int ChangeDisplaySettingsEx([MarshalAs(UnmanagedType.LPStr)] string lpszDeviceName, ref DEVMODE lpDevMode, short hWnd, int dwflags, Int32 lParam);

        /// <summary>
        /// Win32 requires cbSize to be set to the struct size before the call; iDevNum counts up
        /// from 0 through the adapters.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "EnumDisplayDevicesA", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        public static extern int EnumDisplayDevices(Int32 Unused, Int32 iDevNum, ref DISPLAY_DEVICE lpDisplayDevice, Int32 dwFlags);

        /// <summary>
        /// Members are laid out in the Win32 order, with the name strings marshaled as fixed
        /// 32-character inline buffers. The same 26 members, in this order, form the text used by
        /// DataToString and StringToData, so adding or reordering a member means changing both
        /// methods and the count of 26.
        /// </summary>
        public struct DEVMODE
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
            public string dmDeviceName;
            public short dmSpecVersion;
            public short dmDriverVersion;
            public short dmSize;
            public short dmDriverExtra;
            public int dmFields;
            public short dmOrientation;
            public short dmPaperSize;
            public short dmPaperLength;
            public short dmPaperWidth;
            public short dmScale;
            public short dmCopies;
            public short dmDefaultSource;
            public short dmPrintQuality;
            public short dmColor;
            public short dmDuplex;
            public short dmYResolution;
            public short dmTTOption;
            public short dmCollate;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
            public string dmFormName;
            public short dmUnusedPadding;
            public int dmBitsPerPel;
            public int dmPelsWidth;
            public int dmPelsHeight;
            public int dmDisplayFlags;
            public int dmDisplayFrequency;
        }

        /// <summary>
        /// StateFlags carries the DISPLAY_DEVICE_* bits declared at the top of the class.
        /// </summary>
        public struct DISPLAY_DEVICE
        {
            public int cbSize;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
            public string DeviceName;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
            public string DeviceString;
            public int StateFlags;
        }

        #region Utility

        /// <summary>
        /// DEVMODEê∂ê¨å„Ç…ÇPÇ¬ëOÇÃÉfÅ[É^Ç∆îΩámÇÃÇ»Ç¢îzóÒìØémÇ»ÇÃÇ≈,
        /// "dmDeviceName" ÇÕEnumDisplaySettingsÇÃÇ‹ÇÔê∂ê¨å„Ç…ëﬁîíÇµÇ»ÇØÇÍÇŒÇ»ÇÁÇ»Ç¢
        /// </summary>
        /// <param name="uDevmode">classÉCÉìÉXÉ^ÉìÉXämï€Ç»Ç«ÇµÇƒå„Ç≈égÇ§ó\íËÇ¢ÇÍÇÊÅI</param>
        public string DataToString(DEVMODE uDevmode)
        {
            // Joins all 26 members in declaration order with ';' and no trailing separator, so the
            // text has 25 separators. Names are copied verbatim, so a ';' inside a device or form
            // name would shift the fields and StringToData would reject the text. A 32-bit
            // 1920x1080 mode at 60 Hz with no display flags ends in "32;1920;1080;0;60".
            string str = "";
            str = str + uDevmode.dmDeviceName + ";";
            str = str + uDevmode.dmSpecVersion + ";";
            str = str + uDevmode.dmDriverVersion + ";";
            str = str + uDevmode.dmSize + ";";
            str = str + uDevmode.dmDriverExtra + ";";
            str = str + uDevmode.dmFields + ";";
            str = str + uDevmode.dmOrientation + ";";
            str = str + uDevmode.dmPaperSize + ";";
            str = str + uDevmode.dmPaperLength + ";";
            str = str + uDevmode.dmPaperWidth + ";";
            str = str + uDevmode.dmScale + ";";
            str = str + uDevmode.dmCopies + ";";
            str = str + uDevmode.dmDefaultSource + ";";
            str = str + uDevmode.dmPrintQuality + ";";
            str = str + uDevmode.dmColor + ";";
            str = str + uDevmode.dmDuplex + ";";
            str = str + uDevmode.dmYResolution + ";";
            str = str + uDevmode.dmTTOption + ";";
            str = str + uDevmode.dmCollate + ";";
            str = str + uDevmode.dmFormName + ";";
            str = str + uDevmode.dmUnusedPadding + ";";
            str = str + uDevmode.dmBitsPerPel + ";";
            str = str + uDevmode.dmPelsWidth + ";";
            str = str + uDevmode.dmPelsHeight + ";";
            str = str + uDevmode.dmDisplayFlags + ";";
            str = str + uDevmode.dmDisplayFrequency;
            return str;
        }

        /// <summary>
        /// DataToStringÇ≈ê∂ê¨ÇµÇΩï∂éöóÒÇDEVMODEÇ÷ÇÃïœä∑
        /// </summary>
        public DEVMODE StringToData(string strDevmode)
        {
            // Null is treated as empty, and "" splits into a single element, so it fails the count
            // check. Any field count other than 26 returns the default DEVMODE.
            string[] asData = (strDevmode ?? "").Split(';');
            if (asData.Length != 26) {
                //ÉGÉâÅ[
                return new DEVMODE();
            } else {
                try {
                    // The struct is left unassigned so that definite assignment makes the compiler
                    // reject a return that misses a member; all 26 are set below.
                    DEVMODE uDevmode;
                    uDevmode.dmDeviceName = asData[0];
                    // The VisualBasic conversion throws on text that is not a number or does not
                    // fit the target type, which lands in the catch below.
                    uDevmode.dmSpecVersion = ShortType.FromString(asData[1]);
                    uDevmode.dmDriverVersion = ShortType.FromString(asData[2]);
                    uDevmode.dmSize = ShortType.FromString(asData[3]);
                    uDevmode.dmDriverExtra = ShortType.FromString(asData[4]);
                    uDevmode.dmFields = IntegerType.FromString(asData[5]);
                    uDevmode.dmOrientation = ShortType.FromString(asData[6]);
                    uDevmode.dmPaperSize = ShortType.FromString(asData[7]);
                    uDevmode.dmPaperLength = ShortType.FromString(asData[8]);
                    uDevmode.dmPaperWidth = ShortType.FromString(asData[9]);
                    uDevmode.dmScale = ShortType.FromString(asData[10]);
                    uDevmode.dmCopies = ShortType.FromString(asData[11]);
                    uDevmode.dmDefaultSource = ShortType.FromString(asData[12]);
                    uDevmode.dmPrintQuality = ShortType.FromString(asData[13]);
                    uDevmode.dmColor = ShortType.FromString(asData[14]);
                    uDevmode.dmDuplex = ShortType.FromString(asData[15]);
                    uDevmode.dmYResolution = ShortType.FromString(asData[16]);
                    uDevmode.dmTTOption = ShortType.FromString(asData[17]);
                    uDevmode.dmCollate = ShortType.FromString(asData[18]);
                    uDevmode.dmFormName = asData[19];
                    uDevmode.dmUnusedPadding = ShortType.FromString(asData[20]);
                    uDevmode.dmBitsPerPel = IntegerType.FromString(asData[21]);
                    uDevmode.dmPelsWidth = IntegerType.FromString(asData[22]);
                    uDevmode.dmPelsHeight = IntegerType.FromString(asData[23]);
                    uDevmode.dmDisplayFlags = IntegerType.FromString(asData[24]);
                    uDevmode.dmDisplayFrequency = IntegerType.FromString(asData[25]);

                    return uDevmode;
                } catch (Exception) {
                    // A parse failure returns the same default struct as a wrong field count, so
                    // the caller sees both cases as one.
                    return new DEVMODE();
                }
            }
        }

        #endregion
    }

    #endregion

    #region Main

    /// <summary>
    /// Holds the launcher logic; its static fields are shared between Run and intLoadConfig.
    /// </summary>
    internal sealed class Main
    {
        /// <summary>
        /// The INI path is derived from this value: for C:\Tools\GAME.exe it is
        /// C:\Tools\ALSMC_GAME.INI.
        /// </summary>
        private static String strApplicationPath;
        /// <summary>
        /// Set only when intLoadConfig returns 0; Run reads it after a successful load.
        /// </summary>
        private static Config uCommonConfig;
        /// <summary>
        /// Run returns this when the INI cannot be loaded, its screen mode cannot be parsed or the
        /// program cannot be started, so callers can tell it apart from the launched program's result.
        /// </summary>
        const int intConstError = -9999;

        /// <summary>
        /// £”ົΨΌΎ∞Ρº•◊ΎÕﬁ⁄ΩÕΩﬁº∞ΩÁ¥º≠Ø(≈∞ºÆ√¿›¿ﬁ∞Å°≈∞ºÆºÆ›≤ƒ ﬁ∞¿⁄›—¿›≤ƒ ﬁ∞¿⁄ÑÀ⁄ﬁº	
        /// </summary>
        [STAThread]
        public static int Run()
        {
            ScreenResoulutionAPI uScreenResoulutionAPI = new ScreenResoulutionAPI();
            int i, intReturnValue, intDisplayResult;
            ScreenResoulutionAPI.DEVMODE uDevMode = new ScreenResoulutionAPI.DEVMODE();
            string[] aCommand;

            strApplicationPath = System.Reflection.Assembly.GetExecutingAssembly().Location;

            //ºÆ›≤ƒ ﬁ∞¿⁄›—¿›≤ƒ ﬁ∞¿⁄ÑÀ⁄ﬁº¿⁄›—
            intReturnValue = intLoadConfig(System.IO.Path.GetDirectoryName(strApplicationPath) + "\\ALSMC_" + System.IO.Path.GetFileNameWithoutExtension(strApplicationPath) + ".INI");
            // Both a missing file (-2) and a malformed file (-1) end up here with the same
            // message.
            if (intReturnValue != 0) {
                Interaction.MsgBox("ALSMCの設定ファイルが見つかりません.", Constants.vbExclamation, "エラー");
                return intConstError;
            }

            //ÉÇÅ[ÉhÇÃê›íË
            uDevMode = uScreenResoulutionAPI.StringToData(uCommonConfig.strScreenMode);
            // Equals on the struct compares it field by field with a default DEVMODE, which is how
            // a StringToData failure is detected.
            if (uDevMode.Equals(new ScreenResoulutionAPI.DEVMODE())) {
                Interaction.MsgBox("ALSMCの設定ファイルの内容が正しくありません.", Constants.vbExclamation, "エラー");
                return intConstError;
            }
            // The DEVICE key overrides any name inside SCREEN_MODE. dmFields is replaced, so only
            // the five display members apply, whatever flags the stored text had.
            uDevMode.dmDeviceName = uCommonConfig.strDeviceName;
            uDevMode.dmFields = ScreenResoulutionAPI.DM_BITSPERPEL | ScreenResoulutionAPI.DM_PELSWIDTH | ScreenResoulutionAPI.DM_PELSHEIGHT | ScreenResoulutionAPI.DM_DISPLAYFLAGS | ScreenResoulutionAPI.DM_DISPLAYFREQUENCY;
            // The mode is changed before the program is launched, so the program starts in the new
            // mode.
            intDisplayResult = ScreenResoulutionAPI.ChangeDisplaySettingsEx(uCommonConfig.strDeviceName, ref uDevMode, 0, uCommonConfig.bSetPrimary ? ScreenResoulutionAPI.CDS_SET_PRIMARY : ScreenResoulutionAPI.CDS_DYNAMICALLY, 0);

            // Element 0 is this program's own path and is skipped by the Join below. Arguments
            // arrive with their quotes already removed, so any that contain a space are quoted
            // again: [ALSMC.exe, -w, My Save] becomes "<EXEFILE> -w \"My Save\"".
            aCommand = Environment.GetCommandLineArgs();
            for (i = 0; i <= aCommand.Length - 1; i += 1) {
                if (aCommand[i].IndexOf(' ') != -1) aCommand[i] = "\"" + aCommand[i] + "\"";
            }
            try {
                // With Wait set to true and a timeout of -1, Shell blocks until the started
                // program ends, and its return value becomes Run's result. A path that cannot be
                // started throws instead.
                intReturnValue = Interaction.Shell(uCommonConfig.strExeFilePath + " " + String.Join(" ", aCommand, 1, aCommand.Length - 1), AppWinStyle.NormalFocus, true, -1);
            } catch (Exception) {
                Interaction.MsgBox("アプリケーションが起動できません.", Constants.vbExclamation, "エラー");
                intReturnValue = intConstError;
            }

            //Resumeª∂›ΩÆ∞
            if (uCommonConfig.bResumeScreenMode) {
                // The restore step also runs after a failed launch. It reads the registry-stored
                // mode, which the dynamic change above did not overwrite, into the same struct.
                intDisplayResult = ScreenResoulutionAPI.EnumDisplaySettings(uCommonConfig.strDeviceName, ScreenResoulutionAPI.ENUM_REGISTRY_SETTINGS, ref uDevMode);
                // EnumDisplaySettings overwrote the whole struct, so the device name and field
                // mask are set again before the mode is applied.
                uDevMode.dmDeviceName = uCommonConfig.strDeviceName;
                uDevMode.dmFields = ScreenResoulutionAPI.DM_BITSPERPEL | ScreenResoulutionAPI.DM_PELSWIDTH | ScreenResoulutionAPI.DM_PELSHEIGHT | ScreenResoulutionAPI.DM_DISPLAYFLAGS | ScreenResoulutionAPI.DM_DISPLAYFREQUENCY;
                intDisplayResult = ScreenResoulutionAPI.ChangeDisplaySettingsEx(uCommonConfig.strDeviceName, ref uDevMode, 0, ScreenResoulutionAPI.CDS_DYNAMICALLY, 0);
            }
            // This is either Shell's return value or intConstError when the launch failed.
            return intReturnValue;
        }

        /// <summary>
        /// INIÉtÉ@ÉCÉãÇÃì«Ç›çûÇ›
        /// </summary>
        /// <param name="strPathName">ñºëOÇÃÉpÉXÇÕä˘ÇÃÉpÉX</param>
        /// <returns>ÉGÉâÅ[ÉRÅ[Éh</returns>
        /// <remarks>0Å@->óLå¯Ç»Å[ÇΩÇ¡Ç‚ÇÒÅB</remarks>
        public static int intLoadConfig(string strPathName)
        {
            // Keys missing from the section keep the defaults: null strings and false booleans. A
            // missing EXEFILE, for example, leaves a null path.
            Config uConfig = new Config();
            System.IO.StreamReader uFileStream;
            string strBuffer;
            string[] aSplit;
            string strName;

            try {
                // The method returns -2 for a missing file, -1 for any other open, read or format
                // failure, and 0 only when the whole section parsed.
                uFileStream = new System.IO.StreamReader(strPathName);
            } catch (System.IO.FileNotFoundException) {
                return -2;
            } catch (Exception) {
                return -1;
            }

            lock (uFileStream) {
                //[XOOXX]Çíﬁ…¸
                while (true) {
                    try {
                        strBuffer = uFileStream.ReadLine();
                    } catch (Exception) {
                        uFileStream.Close();
                        return -1;
                    }
                    // The section header must equal the upper-cased file name in brackets, such as
                    // [ALSMC_GAME.INI], compared case-sensitively. End of file also stops the search.
                    if (strBuffer == "[" + System.IO.Path.GetFileName(strPathName).ToUpper() + "]" || strBuffer == null)
                        break;
                }
                // Reaching here with null means the header was never found.
                if (strBuffer == null) {
                    uFileStream.Close();
                    return -1;
                }

                //[Å~Å~Å~Å~]ÇÃíTçı
                while (true) {
                    try {
                        strBuffer = uFileStream.ReadLine();
                    } catch (Exception) {
                        uFileStream.Close();
                        return -1;
                    }
                    // The section ends at a blank line, at end of file, or at a line of the form
                    // [..]; the Like pattern matches a literal '[', any text, then a literal ']'.
                    // Keys after a blank line inside the section are therefore not read.
                    if (string.IsNullOrEmpty(strBuffer) || LikeOperator.LikeString(strBuffer, "[[]*[]]", CompareMethod.Binary))
                        break;
                    else {
                        // This splits on the first '=' together with any spaces around it, so
                        // "KEY = value" yields ["KEY", "value"].
                        aSplit = new Regex(" *= *").Split(strBuffer, 2);
                        // A line without '=' aborts the whole load, and uCommonConfig is left as
                        // it was.
                        if (aSplit.Length < 2) {
                            uFileStream.Close();
                            return -1;
                        }
                        // Key names are matched case-insensitively because they are trimmed and
                        // upper-cased.
                        strName = Strings.UCase(Strings.Trim(aSplit[0]));
                        if (strName == "EXEFILE") {
                            uConfig.strExeFilePath = aSplit[1].Trim();
                        } else if (strName == "DEVICE") {
                            // Unlike EXEFILE and SCREEN_MODE, this value is not trimmed, so
                            // trailing spaces stay part of the device name; leading spaces were
                            // already consumed by the split.
                            uConfig.strDeviceName = aSplit[1];
                        } else if (strName == "SCREEN_MODE") {
                            uConfig.strScreenMode = aSplit[1].Trim();
                        } else if (strName == "RESUME_MODE") {
                            // Values are upper-cased first, so "true", "True" and "TRUE" are all
                            // accepted. Any other text fails the load.
                            string strTmp = aSplit[1].ToUpper().Trim();
                            if (strTmp == "TRUE") {
                                uConfig.bResumeScreenMode = true;
                            } else if (strTmp == "FALSE") {
                                uConfig.bResumeScreenMode = false;
                            } else {
                                uFileStream.Close();
                                return -1;
                            }
                        } else if (strName == "SET_PRIMARY") {
                            string strTmp = aSplit[1].ToUpper().Trim();
                            if (strTmp == "TRUE") {
                                uConfig.bSetPrimary = true;
                            } else if (strTmp == "FALSE") {
                                uConfig.bSetPrimary = false;
                            } else {
                                uFileStream.Close();
                                return -1;
                            }
                        } else {
                            // Any unrecognized key makes the whole file invalid.
                            uFileStream.Close();
                            return -1;
                        }
                    }
                }
                uFileStream.Close();
            }

            // The parsed result is published only after the section has been fully read, so Run
            // never sees a partly filled config.
            uCommonConfig = uConfig;
            return 0;
        }

        /// <summary>
        /// Holds one INI section. The two booleans select whether the mode is restored after the
        /// launched program ends and whether CDS_SET_PRIMARY is passed.
        /// </summary>
        private struct Config
        {
            public string strExeFilePath;
            public string strDeviceName;
            public string strScreenMode;
            public bool bResumeScreenMode;
            public bool bSetPrimary;
        }
    }

    #endregion
}
