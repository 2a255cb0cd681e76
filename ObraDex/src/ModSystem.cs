/*
 * Holds settings shared through public static fields, and helpers for logging, INI access, string
 * encoding and license checks. The fields cover log and config folders, database values, language
 * file and license data. erro appends timestamped messages to a daily log file. UlozitDoIni and
 * NacitatZIni call the Win32 profile API on a file picked by a selector byte. Crypt and DeCrypt
 * turn text into colon-separated products of character codes and multipliers, and back. A license
 * check rebuilds a key from board and BIOS serials and the company name, then compares it with the
 * stored key, so strLicenFirma must be set first.
 */
using Microsoft.VisualBasic;
using System.Runtime.InteropServices;
using System.Timers;
using MySql.Data.MySqlClient;
using System;
using Microsoft.VisualBasic.CompilerServices;
using System.Diagnostics;
using System.IO;
using static System.String;
using static System.Environment;
using System.Management;

namespace ObraDex
{
    /// <summary>
    /// All members are static, so every caller reads and writes the same state through the class
    /// name.
    /// </summary>
    [StandardModule]
    internal sealed class ModSystem
    {
        /// <summary>
        /// Overwritten by every erro call with the path of the current day's log file.
        /// </summary>
        public static string strMenoLogSuboru;
        /// <summary>
        /// Ends in a backslash so erro can append a file name directly.
        /// </summary>
        public static string strCestaLog = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) + @"\ObmemexS\Log\";
        /// <summary>
        /// Folder that holds Config.ini, the file used by selector 1 of UlozitDoIni and
        /// NacitatZIni; also ends in a backslash.
        /// </summary>
        public static string strCestaIni = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) + @"\ObmemexS\Config\";
        /// <summary>
        /// File name inside the Language folder under the current directory, used by selector 2; it
        /// must be set before those calls or the path ends at the folder.
        /// </summary>
        public static string strNazovLangIni;
        public static string strFrmPreUdaj;
        public static string strDtbMeno;
        public static string strDtbIp;
        public static string strDtbPrMeno;
        public static string strDtbHeslo;
        public static string strSerialNumber;
        /// <summary>
        /// Company name that ZistPocetUserLicenciaRetunInteger passes to OverLicenciu; it has to be
        /// filled before the user count is asked for.
        /// </summary>
        public static string strLicenFirma;
        public static string strLicencnyKey;
        /// <summary>
        /// Set as a side effect by OverLicenciu to the tier digit of the key it last checked,
        /// whether or not that key matched.
        /// </summary>
        public static int intLicenUser;
        public static bool bolVisibleApp = false;
        public static int intIdSoft = 0;
        public static byte bytRestartApp = 0;
        /// <summary>
        /// User count returned whenever a key fails verification, can't be parsed or carries a tier
        /// digit other than 1 to 4.
        /// </summary>
        public static byte bytLicenUserNereg = 2;

        /// <summary>
        /// Appends errMsg to the day's log, prefixed with the current time, and when plac holds "at
        /// " also the text from its last "at " onward, the last frame of a stack trace. Every
        /// exception is swallowed, so logging never throws back to the caller. A null plac fails at
        /// LastIndexOf and nothing is written.
        /// </summary>
        public static void erro(string errMsg, string plac)
        {
            try
            {
                DateTime timeStamp = System.DateTime.Now;

                string strPomXlog = plac;
                // A match at index 0 fails the later > 0 test, so a plac that starts with "at "
                // logs only the message.
                int intPomZlog = strPomXlog.LastIndexOf("at ");

                try
                {
                    // Day, month and four-digit year in the name give each calendar day its own
                    // file.
                    strMenoLogSuboru = $"{strCestaLog}log_{DateTime.Now.Date.ToString("ddMMyyyy")}.txt";
                }
                catch (Exception ex)
                {
                    erro(ex.Message, ex.StackTrace);
                }

                try
                {
                    // Creates an empty file so the appends below have a target; the catch retries
                    // once, and a second failure drops the message through the outer catch.
                    if (!File.Exists(strMenoLogSuboru))
                        My.MyProject.Computer.FileSystem.WriteAllText(strMenoLogSuboru, "", false);
                }
                catch (Exception ex)
                {
                    My.MyProject.Computer.FileSystem.WriteAllText(strMenoLogSuboru, "", false);
                }

                if (intPomZlog > 0)
                {
                    // Keeps only from the last "at ", e.g. "   at A.B()\r\n   at C.D()" becomes
                    // "at C.D()".
                    strPomXlog = strPomXlog.Substring(intPomZlog);
                    strPomXlog = $"{errMsg}\r\n{strPomXlog}\r\n";
                    // The timestamp is formatted by Visual Basic's conversion rules, so its look
                    // follows the current culture.
                    My.MyProject.Computer.FileSystem.WriteAllText(strMenoLogSuboru, Conversions.ToString(timeStamp) + " :" + strPomXlog, true);
                }
                else
                {
                    strPomXlog = $"{errMsg}\r\n";
                    My.MyProject.Computer.FileSystem.WriteAllText(strMenoLogSuboru, Conversions.ToString(timeStamp) + " :" + strPomXlog, true);
                }
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// ANSI profile read; VBByRefStr lets the native side write into the managed string passed
        /// as lpReturnedString, which is how NacitatZIni gets the value. The return is the count of
        /// characters copied, without the terminator.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "GetPrivateProfileStringA", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        public static extern int GetPrivateProfileString([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpApplicationName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpKeyName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpDefault, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpReturnedString, int lpString, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpFileName);

        /// <summary>
        /// ANSI profile write; the nonzero-on-success return is ignored by UlozitDoIni.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "WritePrivateProfileStringA", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        public static extern int WritePrivateProfileString([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpApplicationName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpKeyName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpString, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpFileName);


        /// <summary>
        /// Selector 0 writes to strCestaKSuboru as given, 1 to Config.ini in strCestaIni, 2 to the
        /// language file; any other value writes nothing. The API result isn't checked and
        /// exceptions are swallowed, so the caller gets no sign of failure.
        /// </summary>
        public static void UlozitDoIni(string strSekcia, string strNazov, string strHodnota, byte bytCisloIniSuboru, string strCestaKSuboru)
        {
            try
            {
                string strCestaPomoc;
                if (bytCisloIniSuboru == 0)
                    WritePrivateProfileString(ref strSekcia, ref strNazov, ref strHodnota, ref strCestaKSuboru);
                else if (bytCisloIniSuboru == 1)
                {
                    strCestaPomoc = strCestaIni + "Config.ini";
                    WritePrivateProfileString(ref strSekcia, ref strNazov, ref strHodnota, ref strCestaPomoc);
                }
                else if (bytCisloIniSuboru == 2)
                {
                    // CurDir is the process's working directory at call time, so this path moves
                    // if that directory changes.
                    strCestaPomoc = Microsoft.VisualBasic.FileSystem.CurDir() + @"\Language\" + strNazovLangIni;
                    WritePrivateProfileString(ref strSekcia, ref strNazov, ref strHodnota, ref strCestaPomoc);
                }
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Reads a value into a space-filled buffer and trims it to the length the API reports.
        /// With selector 0 to 2 as in UlozitDoIni, the result is a boxed string, or
        /// strDefaultHodnota when the value is empty. An unknown selector leaves ret at 0, so the
        /// default comes back. An exception leaves the result null.
        /// </summary>
        public static object NacitatZIni(string strSekcia, string strNazov, string strDefaultHodnota, int intVelkost, byte bytCisloIniSuboru, string strCestaKSUboru)
        {
            object vysledok = default;
            int ret = 0;
            string str;

            try
            {
                // The buffer must exist before the call because the native side writes into it;
                // its size is also passed as the limit, so longer values come back cut to
                // intVelkost - 1 characters.
                str = Microsoft.VisualBasic.Strings.Space(intVelkost);

                string strcesta;
                if (bytCisloIniSuboru == 0)
                    ret = GetPrivateProfileString(ref strSekcia, ref strNazov, ref strDefaultHodnota, ref str, intVelkost, ref strCestaKSUboru);
                else if (bytCisloIniSuboru == 1)
                {
                    strcesta = strCestaIni + "Config.ini";
                    ret = GetPrivateProfileString(ref strSekcia, ref strNazov, ref strDefaultHodnota, ref str, intVelkost, ref strcesta);
                }
                else if (bytCisloIniSuboru == 2)
                {
                    strcesta = Microsoft.VisualBasic.FileSystem.CurDir() + @"\Language\" + strNazovLangIni;
                    ret = GetPrivateProfileString(ref strSekcia, ref strNazov, ref strDefaultHodnota, ref str, intVelkost, ref strcesta);
                }

                // Drops the unused spaces, e.g. intVelkost 255 and a stored "sk" give ret 2 and
                // "sk".
                str = str.Substring(0, ret);

                // The API already returns the default for a missing key; this branch also maps a
                // key present with an empty value to the default.
                if (Operators.CompareString(str, "", false) == 0)
                    vysledok = strDefaultHodnota;
                else
                    vysledok = str;
            }
            catch (Exception ex)
            {
            }
            return vysledok;
        }
        //šifruje jednoduchym sposobom heslo alebo retazec
        public static object Crypt(string strCode, byte bytCisloKodu)
        {
            // Ten multipliers chosen by bytCisloKodu from four fixed sets; any other selector
            // leaves them all zero, so every character encodes as "0".
            byte bytKod1 = 0;
            byte bytKod2 = 0;
            byte bytKod3 = 0;
            byte bytKod4 = 0;
            byte bytKod5 = 0;
            byte bytKod6 = 0;
            byte bytKod7 = 0;
            byte bytKod8 = 0;
            byte bytKod9 = 0;
            byte bytKod10 = 0;
            string strTemp = "";
            int i;

            if (bytCisloKodu == 0)
            {
                bytKod1 = 96;
                bytKod2 = 27;
                bytKod3 = 89;
                bytKod4 = 191;
                bytKod5 = 52;
                bytKod6 = 19;
                bytKod7 = 156;
                bytKod8 = 231;
                bytKod9 = 41;
                bytKod10 = 16;
            }
            else if (bytCisloKodu == 1)
            {
                bytKod1 = 59;
                bytKod2 = 73;
                bytKod3 = 167;
                bytKod4 = 61;
                bytKod5 = 46;
                bytKod6 = 45;
                bytKod7 = 140;
                bytKod8 = 200;
                bytKod9 = 49;
                bytKod10 = 148;
            }
            else if (bytCisloKodu == 2)
            {
                bytKod1 = 206;
                bytKod2 = 189;
                bytKod3 = 154;
                bytKod4 = 63;
                bytKod5 = 247;
                bytKod6 = 16;
                bytKod7 = 135;
                bytKod8 = 42;
                bytKod9 = 49;
                bytKod10 = 17;
            }
            else if (bytCisloKodu == 3)
            {
                bytKod1 = 13;
                bytKod2 = 23;
                bytKod3 = 32;
                bytKod4 = 128;
                bytKod5 = 240;
                bytKod6 = 53;
                bytKod7 = 49;
                bytKod8 = 168;
                bytKod9 = 45;
                bytKod10 = 97;
            }

            try
            {
                // Each character at index i becomes Asc(char) times multiplier number (i mod 10) +
                // 1, followed by a colon, e.g. "AB" gives "65×k1:66×k2:" with k1 and k2 the first
                // two multipliers. Asc uses the ANSI code of the current code page.
                int loopTo = (int)(strCode.Length) - 1;
                for (i = 0; i <= loopTo; i++)
                {
                    // Only indexes 0 to 49 match a branch, so from index 50 on each character
                    // leaves just a colon and its value is not kept.
                    if (i == 0 | i == 10 | i == 20 | i == 30 | i == 40)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod1);
                    if (i == 1 | i == 11 | i == 21 | i == 31 | i == 41)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod2);
                    if (i == 2 | i == 12 | i == 22 | i == 32 | i == 42)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod3);
                    if (i == 3 | i == 13 | i == 23 | i == 33 | i == 43)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod4);
                    if (i == 4 | i == 14 | i == 24 | i == 34 | i == 44)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod5);
                    if (i == 5 | i == 15 | i == 25 | i == 35 | i == 45)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod6);
                    if (i == 6 | i == 16 | i == 26 | i == 36 | i == 46)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod7);
                    if (i == 7 | i == 17 | i == 27 | i == 37 | i == 47)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod8);
                    if (i == 8 | i == 18 | i == 28 | i == 38 | i == 48)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod9);
                    if (i == 9 | i == 19 | i == 29 | i == 39 | i == 49)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod10);
                    // The colon ends every piece, including the last, and DeCrypt splits on it.
                    strTemp = $"{strTemp}:";
                }
            }
            catch (Exception ex)
            {
                erro(ex.Message, ex.StackTrace);
            }

            // Boxed string; an empty input gives "", and a null input is logged through erro and
            // also gives "".
            return strTemp;
        }
        //rozsifruje jednoduchym sposobom heslo alebo retazec
        public static object DeCrypt(string strCode, byte bytCisloKodu)
        {
            // Reverses Crypt and needs the same selector to get the same multipliers. Digits
            // gather in strTemp until a colon. The number is then divided by the multiplier for
            // the piece's ordinal, rounded and turned back into a character with Chr. Text after
            // the last colon is ignored.
            byte bytKod1 = 0;
            byte bytKod2 = 0;
            byte bytKod3 = 0;
            byte bytKod4 = 0;
            byte bytKod5 = 0;
            byte bytKod6 = 0;
            byte bytKod7 = 0;
            byte bytKod8 = 0;
            byte bytKod9 = 0;
            byte bytKod10 = 0;
            byte bytPocitadlo;
            string strTemp = "";
            string strTemp2;
            
            strTemp2 = "";
            bytPocitadlo = 0;
            int i;

            if (bytCisloKodu == 0)
            {
                bytKod1 = 96;
                bytKod2 = 27;
                bytKod3 = 89;
                bytKod4 = 191;
                bytKod5 = 52;
                bytKod6 = 19;
                bytKod7 = 156;
                bytKod8 = 231;
                bytKod9 = 41;
                bytKod10 = 16;
            }
            else if (bytCisloKodu == 1)
            {
                bytKod1 = 59;
                bytKod2 = 73;
                bytKod3 = 167;
                bytKod4 = 61;
                bytKod5 = 46;
                bytKod6 = 45;
                bytKod7 = 140;
                bytKod8 = 200;
                bytKod9 = 49;
                bytKod10 = 148;
            }
            else if (bytCisloKodu == 2)
            {
                bytKod1 = 206;
                bytKod2 = 189;
                bytKod3 = 154;
                bytKod4 = 63;
                bytKod5 = 247;
                bytKod6 = 16;
                bytKod7 = 135;
                bytKod8 = 42;
                bytKod9 = 49;
                bytKod10 = 17;
            }
            else if (bytCisloKodu == 3)
            {
                bytKod1 = 13;
                bytKod2 = 23;
                bytKod3 = 32;
                bytKod4 = 128;
                bytKod5 = 240;
                bytKod6 = 53;
                bytKod7 = 49;
                bytKod8 = 168;
                bytKod9 = 45;
                bytKod10 = 97;
            }

            try
            {
                int loopTo = (int)(strCode.Length) - 1;
                for (i = 0; i <= loopTo; i++)
                {
                    // Ordinal string comparison: every non-colon character is kept as part of the
                    // current number.
                    if (Operators.CompareString(strCode.Substring(i, 1), ":", false) != 0)
                        strTemp = strTemp + strCode.Substring(i, 1);
                    else
                    {
                        // bytPocitadlo counts finished pieces; pieces 50 and later match no branch
                        // and are dropped, matching the empty pieces Crypt writes past index 49.
                        if (bytPocitadlo == 0 | bytPocitadlo == 10 | bytPocitadlo == 20 | bytPocitadlo == 30 | bytPocitadlo == 40)
                            strTemp2 = strTemp2 + Conversions.ToString(Strings.Chr((int)Math.Round(Conversions.ToInteger(strTemp) / (double)bytKod1)));
                        if (bytPocitadlo == 1 | bytPocitadlo == 11 | bytPocitadlo == 21 | bytPocitadlo == 31 | bytPocitadlo == 41)
                            strTemp2 = strTemp2 + Conversions.ToString(Strings.Chr((int)Math.Round(Conversions.ToInteger(strTemp) / (double)bytKod2)));
                        if (bytPocitadlo == 2 | bytPocitadlo == 12 | bytPocitadlo == 22 | bytPocitadlo == 32 | bytPocitadlo == 42)
                            strTemp2 = strTemp2 + Conversions.ToString(Strings.Chr((int)Math.Round(Conversions.ToInteger(strTemp) / (double)bytKod3)));
                        if (bytPocitadlo == 3 | bytPocitadlo == 13 | bytPocitadlo == 23 | bytPocitadlo == 33 | bytPocitadlo == 43)
                            strTemp2 = strTemp2 + Conversions.ToString(Strings.Chr((int)Math.Round(Conversions.ToInteger(strTemp) / (double)bytKod4)));
                        if (bytPocitadlo == 4 | bytPocitadlo == 14 | bytPocitadlo == 24 | bytPocitadlo == 34 | bytPocitadlo == 44)
                            strTemp2 = strTemp2 + Conversions.ToString(Strings.Chr((int)Math.Round(Conversions.ToInteger(strTemp) / (double)bytKod5)));
                        if (bytPocitadlo == 5 | bytPocitadlo == 15 | bytPocitadlo == 25 | bytPocitadlo == 35 | bytPocitadlo == 45)
                            strTemp2 = strTemp2 + Conversions.ToString(Strings.Chr((int)Math.Round(Conversions.ToInteger(strTemp) / (double)bytKod6)));
                        if (bytPocitadlo == 6 | bytPocitadlo == 16 | bytPocitadlo == 26 | bytPocitadlo == 36 | bytPocitadlo == 46)
                            strTemp2 = strTemp2 + Conversions.ToString(Strings.Chr((int)Math.Round(Conversions.ToInteger(strTemp) / (double)bytKod7)));
                        if (bytPocitadlo == 7 | bytPocitadlo == 17 | bytPocitadlo == 27 | bytPocitadlo == 37 | bytPocitadlo == 47)
                            strTemp2 = strTemp2 + Conversions.ToString(Strings.Chr((int)Math.Round(Conversions.ToInteger(strTemp) / (double)bytKod8)));
                        if (bytPocitadlo == 8 | bytPocitadlo == 18 | bytPocitadlo == 28 | bytPocitadlo == 38 | bytPocitadlo == 48)
                            strTemp2 = strTemp2 + Conversions.ToString(Strings.Chr((int)Math.Round(Conversions.ToInteger(strTemp) / (double)bytKod9)));
                        if (bytPocitadlo == 9 | bytPocitadlo == 19 | bytPocitadlo == 29 | bytPocitadlo == 39 | bytPocitadlo == 49)
                            strTemp2 = strTemp2 + Conversions.ToString(Strings.Chr((int)Math.Round(Conversions.ToInteger(strTemp) / (double)bytKod10)));
                        // Checked add: a 256th colon overflows the byte, which is caught and
                        // logged, and the text decoded so far is returned.
                        bytPocitadlo = checked((byte)(bytPocitadlo + 1));
                        strTemp = "";
                    }
                }

            }
            catch (Exception ex)
            {
                // A piece that isn't a number also ends up here, and the partial result in
                // strTemp2 is still returned.
                erro(ex.Message, ex.StackTrace);

            }

            return strTemp2;
        }

        /// <summary>
        /// Reads the tier digit at index 12 of the key and maps 1, 2, 3 and 4 to 25, 50, 250 and
        /// 30000 users, but only after OverLicenciu confirms the key for this machine and
        /// strLicenFirma. Known tiers come back boxed as int but the fallback as byte, so callers
        /// should convert rather than unbox directly.
        /// </summary>
        public static object ZistPocetUserLicenciaRetunInteger(string strLicKey)
        {
            object ZistPocetUserLicenciaRetunInteger = default;
            byte bytLicCislo;

            try
            {
                // A key shorter than 13 characters or a non-digit there throws, and the catch
                // returns the unregistered count.
                bytLicCislo = Conversions.ToByte(strLicKey.Substring(12, 1));
                if (Operators.ConditionalCompareObjectEqual(OverLicenciu(strLicKey, strLicenFirma), true, false))
                {
                    if (bytLicCislo == 1)
                        ZistPocetUserLicenciaRetunInteger = 25;
                    else if (bytLicCislo == 2)
                        ZistPocetUserLicenciaRetunInteger = 50;
                    else if (bytLicCislo == 3)
                        ZistPocetUserLicenciaRetunInteger = 250;
                    else if (bytLicCislo == 4)
                        ZistPocetUserLicenciaRetunInteger = 30000;
                    else
                        ZistPocetUserLicenciaRetunInteger = bytLicenUserNereg;
                }
                else
                {
                    ZistPocetUserLicenciaRetunInteger = bytLicenUserNereg;
                }
            }
            catch (Exception ex)
            {
                ZistPocetUserLicenciaRetunInteger = bytLicenUserNereg;

            }
            return ZistPocetUserLicenciaRetunInteger;
        }

        /// <summary>
        /// Rebuilds the key expected on this machine from the hardware key, the tier digit taken
        /// from the candidate key itself and the company name encoded by CryptHWKey. It returns
        /// boxed true only on an exact, case-sensitive match. Exceptions, such as a short key, are
        /// not caught here and reach the caller.
        /// </summary>
        public static object OverLicenciu(string strLicKey, string strFirma)
        {
            string strHWRKey = Conversions.ToString(ZistiHWRKey());
            string strLicKeyPomoc;
            string strFirmaAscii = Conversions.ToString(CryptHWKey(strFirma));

            intLicenUser = Conversions.ToInteger(strLicKey.Substring(12, 1));
            strLicKeyPomoc = Conversions.ToString(VygenerujLicencnyKey(strHWRKey, intLicenUser, strFirmaAscii));

            if (Operators.CompareString(strLicKeyPomoc, strLicKey, false) == 0)
                return true;
            return false;
        }

        /// <summary>
        /// Builds a key from three parts joined in order. The first is twelve characters taken from
        /// fixed positions of the 30-digit hardware key, with position 21 used twice. The second is
        /// the license count. The third is the product of digits 5 to 7 of the hardware key, count
        /// + 6, the first plus last digit of strFirma, and the sum of all 30 hardware digits.
        /// </summary>
        public static object VygenerujLicencnyKey(string strHWRKey, int IntPocetLic, string strFirma)
        {
            int intFirma;
            string strResult = "";
            int intTemp2, intTemp;
            int intIndex = 0;
            int l;

            try
            {
                // Sums all 30 digits; if the key is shorter or holds a non-digit, the exception is
                // swallowed and the partial sum is kept.
                int loopTo = 29;
                for (l = 0; l <= loopTo; l++)
                    intIndex = intIndex + Conversions.ToInteger(strHWRKey.Substring(l, 1));
            }
            catch (Exception ex)
            {
            }

            // Exactly twelve characters, so a single-digit count lands at index 12, the position
            // OverLicenciu and ZistPocetUserLicenciaRetunInteger read the tier from.
            strResult = strResult + strHWRKey.Substring(1, 1) + strHWRKey.Substring(7, 1) + strHWRKey.Substring(4, 1) + strHWRKey.Substring(21, 1) + strHWRKey.Substring(12, 1) + strHWRKey.Substring(18, 1) + strHWRKey.Substring(24, 1) + strHWRKey.Substring(10, 1) + strHWRKey.Substring(21, 1) + strHWRKey.Substring(19, 1) + strHWRKey.Substring(3, 1) + strHWRKey.Substring(8, 1);

            strResult = strResult + Conversions.ToString(IntPocetLic);

            intTemp = Conversions.ToInteger(strHWRKey.Substring(5, 3));
            intFirma = strFirma.Length;
            intTemp2 = Conversions.ToInteger(strFirma.Substring(0, 1)) + Conversions.ToInteger(strFirma.Substring(intFirma - 1, 1));

            // E.g. digits 5 to 7 "123", count 2, strFirma starting with 4 and ending with 0, digit
            // sum 135: 123 × 8 × 4 × 135 = 531360, appended after the count.
            strResult = strResult + Conversions.ToString(intTemp * (IntPocetLic + 6) * intTemp2 * intIndex);

            return strResult;
        }

        /// <summary>
        /// Builds the 30-digit hardware key from the baseboard and BIOS serial numbers read through
        /// WMI. Each serial is encoded by CryptHWKey. Digits 5 to 24 of the board encoding are then
        /// joined to the first 10 of the BIOS encoding. If several instances are returned, the last
        /// one wins.
        /// </summary>
        public static object ZistiHWRKey()
        {
            object functionReturnValue = default;
            string strAdapter = default;
            string strBios = default;
            string strHardvareKeyAdapter;
            string strHardvareKeyBios;

            try
            {
                var searchBaseBoard = new ManagementObjectSearcher("SELECT * FROM Win32_BaseBoard");
                var searchBios = new ManagementObjectSearcher("SELECT * FROM Win32_BIOS");

                try
                {
                    foreach (ManagementObject objBoard in searchBaseBoard.Get())
                    {
                        strAdapter = objBoard.GetPropertyValue("SerialNumber").ToString();

                        // Serials under five characters, and null values or failed queries through
                        // the catch, are replaced by fixed text so a key can still be built.
                        if (strAdapter.Length < 5)
                            strAdapter = "System nezistil adapter";
                    }
                }
                catch (Exception ex)
                {
                    strAdapter = "System nezistil adapter";
                }

                try
                {
                    foreach (ManagementObject objBios in searchBios.Get())
                    {
                        strBios = objBios.GetPropertyValue("SerialNumber").ToString();
                        if (strBios.Length < 5)
                           strBios = "System nezistil bios";
                    }
                }
                catch (Exception ex)
                {
                    strBios = "System nezistil bios";
                }

                strHardvareKeyAdapter = Conversions.ToString(CryptHWKey(strAdapter));
                strHardvareKeyBios = Conversions.ToString(CryptHWKey(strBios));
                // Each character encodes to two or more digits, and fewer than 13 board characters
                // or 5 BIOS characters make Substring throw. A board query with no rows leaves
                // strAdapter null, CryptHWKey then returns "", and Substring throws too.
                functionReturnValue = strHardvareKeyAdapter.Substring(5, 20) + strHardvareKeyBios.Substring(0, 10);
            }
            catch (Exception ex)
            {
                // Falls back to the fixed texts for both serials, so the key comes from the
                // placeholders alone.
                strAdapter = "System nezistil adapter";
                strBios = "System nezistil bios";
                strHardvareKeyAdapter = Conversions.ToString(CryptHWKey(strAdapter));
                strHardvareKeyBios = Conversions.ToString(CryptHWKey(strBios));
                functionReturnValue = strHardvareKeyAdapter.Substring(5, 20) + strHardvareKeyBios.Substring(0, 10);
            }

            return functionReturnValue;
        }

        /// <summary>
        /// Same scheme as Crypt with its own fixed multipliers, but with no separators, so the
        /// result is one run of digits. Only the first 50 characters count, and results follow the
        /// current ANSI code page. A null input is logged and gives "".
        /// </summary>
        public static object CryptHWKey(string strCode)
        {
            byte bytKod1 = 205;
            byte bytKod2 = 179;
            byte bytKod3 = 56;
            byte bytKod4 = 23;
            byte bytKod5 = 52;
            byte bytKod6 = 250;
            byte bytKod7 = 148;
            byte bytKod8 = 24;
            byte bytKod9 = 49;
            byte bytKod10 = 112;
            string strTemp = "";
            int i;

            try
            {
                int loopTo = (int)(strCode.Length) - 1;

                for (i = 0; i <= loopTo; i++)
                {
                    if (i == 0 | i == 10 | i == 20 | i == 30 | i == 40)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod1);

                    if (i == 1 | i == 11 | i == 21 | i == 31 | i == 41)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod2);

                    if (i == 2 | i == 12 | i == 22 | i == 32 | i == 42)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod3);

                    if (i == 3 | i == 13 | i == 23 | i == 33 | i == 43)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod4);

                    if (i == 4 | i == 14 | i == 24 | i == 34 | i == 44)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod5);

                    if (i == 5 | i == 15 | i == 25 | i == 35 | i == 45)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod6);

                    if (i == 6 | i == 16 | i == 26 | i == 36 | i == 46)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod7);

                    if (i == 7 | i == 17 | i == 27 | i == 37 | i == 47)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod8);

                    if (i == 8 | i == 18 | i == 28 | i == 38 | i == 48)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod9);

                    if (i == 9 | i == 19 | i == 29 | i == 39 | i == 49)
                        strTemp = strTemp + Conversions.ToString(Strings.Asc(strCode.Substring(i, 1)) * bytKod10);
                }
            }
            catch (Exception ex)
            {
                erro(ex.Message, ex.StackTrace);
            }

            return strTemp;
        }
    }
}
