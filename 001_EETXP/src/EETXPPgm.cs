/*
 * Runs as a one-shot helper that reads a sales record from a text file named on the command line,
 * hands it to a JADU.EETXP object to send it online or to compute a signature offline, and then
 * writes a result file and one audit line. Main first checks that three library DLLs sit beside
 * the executable with exact versions, and it offers an installer and exits if any does not match.
 * Only after that check does it call LoadData, create the JADU.EETXP instance and run EETXP.
 * LoadData fills the shared Setup values that EETXP, WriteResulToFile and WriteToLogFile read
 * later, and both writers read the same static instance after EETXP has set it up. Every catch
 * block shown ends the process with exit code 1 through WriteErrorMessage.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Diagnostics;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Collections.Generic;
using System.Globalization;

namespace EETXP
{
    /// <summary>
    /// Holds all its state in static fields, so the methods below depend on being called in the
    /// order Main uses within a single process run.
    /// </summary>
    class Program
    {
        /// <summary>
        /// Records why the libraries must be installed; Main uses it to choose the prompt text.
        /// </summary>
        private enum DOWNLOAD_TYPE
        {
            NOT_FOUND,
            OLD_VERSION
        };

        /// <summary>
        /// Reader for the input file; LoadData opens it and closes it after the remaining text has
        /// been read.
        /// </summary>
        static StreamReader sr;
        /// <summary>
        /// Writer used by WriteResulToFile for the result file; WriteToLogFile declares its own
        /// local writer with the same name.
        /// </summary>
        static StreamWriter m_sw;
        /// <summary>
        /// Created in Main only after LoadData has returned; EETXP sets its properties and both
        /// writers read its results.
        /// </summary>
        static JADU.EETXP eet;
        static String LOG_FILE;
        static String HOTLINE_FILE;
        static String SETUP_FILE;
        static String PRODUCTION_URL;
        static String PLAYGROUND_URL;
        /// <summary>
        /// Libraries checked at start-up, each paired with the exact version string it must report.
        /// </summary>
        static List<ReqLibrary> RequiredLibrariesList;
        /// <summary>
        /// Names of libraries that are missing or report a different version; any entry stops the
        /// program before the input file is read.
        /// </summary>
        static List<String> LibrariesForDownload;
        /// <summary>
        /// Set by IsTestFrameworkOnly when the input file has at most one line; WriteResulToFile
        /// then writes only the framework check message.
        /// </summary>
        static Boolean TEST_MODE_ONLY;
        /// <summary>
        /// Holds the reason set by the last library that failed the check in Main's loop, and that
        /// reason alone decides which prompt is shown.
        /// </summary>
        static DOWNLOAD_TYPE downloadType;

        //----------------------------------------------------------------------------
        //
        //  Name        : Program.Main
        //  Input       : none
        //  Output      : none
        //  Description : Vstupni metoda aplikace
        //  Note        : Vstupni soubor se zaslanymi daty: <cesta_k_vystupnimu_souboru>\n<soubor_CRT>\n<heslo_k_CRT>\n<ostra-verze-EET/playground>\n<retez se zaslanymi daty>
        //  Modified    : 18.03.2020
        //----------------------------------------------------------------------------
        static void Main(string[] args)
        {
            try 
            {
                // The log and installer paths are built from the executable's folder, so they do
                // not depend on the current working directory.
                LOG_FILE = string.Format("{0}\\{1}", Application.StartupPath, "UCTOEET.LOG");
                SETUP_FILE = string.Format("{0}\\{1}", Application.StartupPath, "EETXPLIB.EXE");
                HOTLINE_FILE = "EETXP.HTL";
                PRODUCTION_URL = "https://prod.eet.cz:443/eet/services/EETServiceSOAP/v3";
                PLAYGROUND_URL = "https://pg.eet.cz/eet/services/EETServiceSOAP/v3";
                // When EET_URL is set, it replaces both addresses, so the playground flag read
                // from the input file no longer changes the target.
                if (Environment.GetEnvironmentVariable("EET_URL") != null) PRODUCTION_URL = PLAYGROUND_URL = Environment.GetEnvironmentVariable("EET_URL");

                // Versions are compared as whole strings against AssemblyName.Version.ToString(),
                // which gives four parts such as 2.0.6108.2, so a newer build also counts as a
                // mismatch and is queued.
                RequiredLibrariesList = new List<ReqLibrary>
                {
                    new ReqLibrary { RequiredVersion = "2.0.6108.2", LibName = "Rebex.Common.dll" },
                    new ReqLibrary { RequiredVersion = "3.0.6108.2", LibName = "Rebex.Networking.dll" },
                    new ReqLibrary { RequiredVersion = "1.0.6108.2", LibName = "Rebex.Http.dll" }
                };
                LibrariesForDownload = new List<String>();

                Assembly assembly = null;

                // Every library is checked, even after one has failed, so LibrariesForDownload
                // lists all the failures at once.
                foreach (var req_lib in RequiredLibrariesList)
                {
                    if (!LibraryExists(string.Format("{0}\\{1}", Application.StartupPath, req_lib.LibName)))
                    {
                        LibrariesForDownload.Add(req_lib.LibName);
                        downloadType = DOWNLOAD_TYPE.NOT_FOUND;
                        continue;
                    }

                    else
                    {
                        // LoadFrom loads the DLL into this process only to read its assembly
                        // version.
                        assembly = System.Reflection.Assembly.LoadFrom(Application.StartupPath + "\\" + req_lib.LibName);
                        Version version = assembly.GetName().Version;

                        req_lib.CurrenVersion = version.ToString();

                        if(req_lib.CurrenVersion != req_lib.RequiredVersion)
                        {
                            LibrariesForDownload.Add(req_lib.LibName);
                            downloadType = DOWNLOAD_TYPE.OLD_VERSION;
                        }
                    }
                }

                // Whether the user answers yes or no, the program exits with code 1 after the
                // prompt. The installer is started with the program folder as its target
                // directory, and the program does not wait for it.
                if (LibrariesForDownload.Count > 0)
                {
                    if(downloadType == DOWNLOAD_TYPE.NOT_FOUND)
                    {
                        if (MessageBox.Show(string.Format("Před prvním spuštěním programu je třeba doinstalovat nezbytné komponenty.\nChcete spustit instalaci nyní?"), "Účto EET XP", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            ProcessStartInfo installer = new ProcessStartInfo(SETUP_FILE, "/DIR=" + Application.StartupPath);
                            Process.Start(installer);
                        }
                    }
                    else
                    {
                        if (MessageBox.Show(string.Format("Byly nalezeny starší verze knihoven, než které jsou nezbytné ke spuštění programu.\nChcete spustit instalaci nyní?"), "Účto EET XP", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            ProcessStartInfo installer = new ProcessStartInfo(SETUP_FILE, "/DIR=" + Application.StartupPath);
                            Process.Start(installer);
                        }
                    }
                    
                    Environment.Exit(1);
                }

                // Exactly one argument, the path of the input file, is accepted; any other count
                // shows an error and exits with code 1.
                if (args.Length != 1)
                {
                    MessageBox.Show(String.Format("Chybný počet vstupních parametrů.\nAplikace bude ukončena."), "Účto EETXP - chyba", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    Environment.Exit(1);
                }
                if (File.Exists(args[0]))
                {
                    LoadData(args[0]);      //Nacteni dat ze souboru
                }
                else
                {
                    MessageBox.Show(String.Format("Cesta k souboru {0} neexistuje.", args[0]), "Účto EETXP - chyba", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    Environment.Exit(1);
                }

                // Created only after LoadData has returned; any parse error inside LoadData has
                // already ended the process through WriteErrorMessage.
                eet = new JADU.EETXP();             //vytvoreni instance objektu

                EETXP();                            //odeslani/overeni trzby *.p7m
            }
            catch (Exception ex)
            {
                WriteErrorMessage(ex);
                Environment.Exit(1);
            }
        }


        //----------------------------------------------------------------------------
        //
        //  Name        : Program.EETXP
        //  Input       : none
        //  Output      : none
        //  Description : Odeslani/overeni trzby p7m
        //  Note        : 
        //  Modified    : 11.11.2014
        //              : 17.08.2017 - odchyceni chyb nedostupnosti EET a nastaveni OnLine, nebo wwww adresa
        //                        02.03.2020 - dynamické přiřazení test/prod
        //              : 18.03.2020
        //----------------------------------------------------------------------------
        private static void EETXP()
        {
            // Copies the parsed Setup values onto the shared JADU.EETXP instance and then takes
            // one of two paths based on Setup.OnLine. Offline, it computes a signature from six
            // pipe-joined fields through Crypto; online, it calls Trzba with every amount. Both
            // paths then write the result file and the audit line, in that order.
            try
            {
                eet.DIC       = Setup.DicPoplatnik;
                eet.DICZast   = Setup.DicPoverujici;
                // The playground address is chosen when the fourth input line equals PG in any
                // letter case.
                eet.SetURL    = (Setup.PlayGround) ? PLAYGROUND_URL : PRODUCTION_URL;

                //.p12 certifikat a heslo k nemu musi byt zasilano spolu s dalse risici daty odesilane k podepsani. Program musi 
                //prevest tyto informace do vzdy prepisovaneho souboru *.p7m
                if (!String.IsNullOrEmpty(Setup.CertFile))
                {
                    eet.CertSb    = Setup.CertFile;
                    eet.CertHeslo = Setup.CertPassword;
                }
                else 
                {
                    // Reached only when the certificate path from line two of the input file is
                    // empty.
                    MessageBox.Show(String.Format("Chyba:\nSoubor s certifikátem neexistuje nebo je chybné heslo.\n\nAplikace bude ukončena"), "Účto EETXP - chyba", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    Environment.Exit(1);
                }

                // These values come from the attribute string parsed in LoadData; Rezim keeps its
                // earlier value if its attribute failed to parse.
                eet.Rezim     = Setup.Rezim;
                eet.Overeni   = Setup.Overeni;
                eet.IDProvoz  = Setup.IdProvoz;
                eet.IDPokl    = Setup.IdPokladna;
                // A fresh GUID is made for each run and passed to Trzba as the message identifier;
                // the offline path does not use it.
                string uuid   = System.Guid.NewGuid().ToString();
                string bkp    = String.Empty;

                if (!Setup.OnLine)
                {
                    // The fields are joined with a pipe in a fixed order, and the total is
                    // formatted with two decimals and a dot. For example, DIC CZ1, provoz 11,
                    // pokladna P1, doklad 7, the date text D and a total of 1234.5 give
                    // CZ1|11|P1|7|D|1234.50.
                    string pkp_data = Setup.DicPoplatnik + "|" + Setup.IdProvoz + "|" + Setup.IdPokladna + "|" + Setup.CisloDokladu + "|" + Setup.DatumTrzby + "|" + Setup.CelkovaTrzba.ToString("F2", CultureInfo.InvariantCulture).Trim();
                    string s_crypto = eet.Crypto(pkp_data);
                    // Crypto returns the string 0 on success. Any other text is shown as the
                    // error, and the process exits with code 1 before the result file or the log
                    // line is written.
                    if (s_crypto != "0")
                    {
                        MessageBox.Show(String.Format("Chyba:\n{0}", s_crypto), "Účto EETXP - chyba", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        Environment.Exit(1);
                    }
                }
                else
                {
                    // The send time is the current local time with its UTC offset appended, for
                    // example ending in +01:00. The returned value is kept in bkp, but the output
                    // files are built from the instance's own properties.
                    bkp = eet.Trzba(uuid, Setup.PrvniZaslani, Setup.CisloDokladu, Setup.DatumTrzby, DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz"), Setup.CelkovaTrzba, Setup.ZakladNepodlehaDPH, Setup.ZaklDan1, Setup.Dan1, Setup.ZaklDan2, Setup.Dan2, Setup.ZaklDan3, Setup.Dan3, Setup.PouziteZbozi1, Setup.PouziteZbozi2, Setup.PouziteZbozi3, Setup.CestovniSluzby, Setup.UrcenoCerpZuct, Setup.CerpZuct);
                }

                //Chyby korektniho nacteni zaznamu se zapisi pouze do LOG souboru - vystupni soubor se vzdy vytvari
                WriteResulToFile(Setup.VystupniSoubor);

                //Zaznam do auditniho souboru
                WriteToLogFile(LOG_FILE, eet);
            }
            catch (Exception ex)
            {
                WriteErrorMessage(ex);
            }
        }

        //----------------------------------------------------------------------------
        //
        //  Name        : Program.LoadData
        //  Input       : filename
        //  Output      : none
        //  Description : Nacteni trzby ze souboru
        //  Note        : 
        //  Modified    : 02.03.2020
        //                12.03.2020
        //----------------------------------------------------------------------------
        private static void LoadData(string fileName)
        {
            // Reads the input file in a fixed line order: output path, certificate path,
            // certificate password, PG or another target, and then the rest as one string of
            // name="value" attributes. Each attribute is found by a case-insensitive regex that
            // takes the first match. Text fields get an empty string when their attribute is
            // absent, while numeric fields keep their previous value if absent or unparsable.
            // Dates and booleans are parsed strictly.
            try
            {
                Decimal pom_decimal = 0;

                /* Nacteni vstupniho retezce se zaslanymi daty */
                sr = new StreamReader(fileName);

                /* Prvni radek - cesta k souboru s vystupnimi daty */
                Setup.VystupniSoubor = sr.ReadLine();

                /* Kontrola, zda je predmet slat pouze kvuli overeni platneho frameworku */
                if (IsTestFrameworkOnly(fileName))
                {
                    // A one-line input file means only the framework check was requested. The
                    // result file gets the check message, and the process exits with -1 before the
                    // certificate lines are read.
                    WriteResulToFile(Setup.VystupniSoubor);
                    Environment.Exit(-1);
                }

                /* Druhy radek - CRT soubor */
                Setup.CertFile = sr.ReadLine();
                /* Treti radek - heslo k CRT */
                Setup.CertPassword = sr.ReadLine();
                /* Ctvrtym radkem pozadavek na pouziti ostre EET verze nebo playground */
                Setup.PlayGround = sr.ReadLine().ToUpper() == "PG";
                /* Zbyle radky odesilane data */
                Setup.Trzba = sr.ReadToEnd();
                sr.Close();
                Setup.Trzba = Setup.Trzba.Replace("\r\n", " ");    //je to jednoradkovy retezec, ale dochazelo ke zbytecnemu tezeni VFP, tudiz preventivne osetrem

                /* Najdi a nastav vse co ma v zaslanem retezci */
                /* dat_trzby */
                string re1 = "dat_trzby=\\\"([^\\\"]*)\\\"";
                // The pattern captures everything between the quotes after the name; when there is
                // no match, Groups[1].Value is an empty string.
                Match m1 = Regex.Match(Setup.Trzba, re1, RegexOptions.IgnoreCase);

                // DateTime.Parse uses the current culture and throws on an empty capture. A value
                // without an offset is read as local time and written back with the local offset
                // appended.
                DateTime datumTrzby = DateTime.Parse(m1.Groups[1].Value);

                Setup.DatumTrzby = datumTrzby.ToString("yyyy-MM-ddTHH:mm:sszzz");

                /* prvni_zaslani */
                string re2 = "prvni_zaslani=\\\"([^\\\"]*)\\\"";
                Match m2 = Regex.Match(Setup.Trzba, re2, RegexOptions.IgnoreCase);
                // Convert.ToBoolean accepts true or false in any letter case; anything else,
                // including an empty capture, throws and ends the run.
                Setup.PrvniZaslani = Convert.ToBoolean(m2.Groups[1].Value);

                /* online */
                string re3 = "on_line=\\\"([^\\\"]*)\\\"";
                Match m3 = Regex.Match(Setup.Trzba, re3, RegexOptions.IgnoreCase);
                Setup.OnLine = Convert.ToBoolean(m3.Groups[1].Value);

                /* overeni */
                string re4 = "overeni=\\\"([^\\\"]*)\\\"";
                Match m4 = Regex.Match(Setup.Trzba, re4, RegexOptions.IgnoreCase);
                Setup.Overeni = Convert.ToBoolean(m4.Groups[1].Value);

                /* dic_popl */
                string re5 = "dic_popl=\\\"([^\\\"]*)\\\"";
                Match m5 = Regex.Match(Setup.Trzba, re5, RegexOptions.IgnoreCase);
                // A missing attribute leaves an empty string here rather than null.
                Setup.DicPoplatnik = m5.Groups[1].Value;

                /* dic_poverujiciho */
                string re6 = "dic_poverujiciho=\\\"([^\\\"]*)\\\"";
                Match m6 = Regex.Match(Setup.Trzba, re6, RegexOptions.IgnoreCase);
                Setup.DicPoverujici = m6.Groups[1].Value;

                /* id_provoz */
                string re7 = "id_provoz=\\\"([^\\\"]*)\\\"";
                Match m7 = Regex.Match(Setup.Trzba, re7, RegexOptions.IgnoreCase);
                Setup.IdProvoz = m7.Groups[1].Value;

                /* id_pokl */
                string re8 = "id_pokl=\\\"([^\\\"]*)\\\"";
                Match m8 = Regex.Match(Setup.Trzba, re8, RegexOptions.IgnoreCase);
                Setup.IdPokladna = m8.Groups[1].Value;

                /* porad_cis */
                string re9 = "porad_cis=\\\"([^\\\"]*)\\\"";
                Match m9 = Regex.Match(Setup.Trzba, re9, RegexOptions.IgnoreCase);
                Setup.CisloDokladu = m9.Groups[1].Value;

                /* celk_trzba */
                string re10 = "celk_trzba=\\\"([^\\\"]*)\\\"";
                Match m10 = Regex.Match(Setup.Trzba, re10, RegexOptions.IgnoreCase);
                // Amounts use a dot as the decimal separator and may carry a leading sign, as a
                // refund does. A missing or unparsable value leaves the previous Setup value
                // unchanged instead of setting zero. pom_decimal is reset after each field.
                if (Decimal.TryParse(m10.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.CelkovaTrzba = pom_decimal;
                // Resetting only clears the scratch value; the Setup field has already been set or
                // left unchanged.
                pom_decimal = 0;

                /* zakl_dan1 */
                string re11 = "zakl_dan1=\\\"([^\\\"]*)\\\"";
                Match m11 = Regex.Match(Setup.Trzba, re11, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m11.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.ZaklDan1 = pom_decimal;
                pom_decimal = 0;

                /* dan1 */
                string re12 = "[^_]dan1=\\\"([^\\\"]*)\\\"";
                // The [^_] prefix stops this pattern from matching inside zakl_dan1. In
                // zakl_dan1="100" dan1="21" it skips the first occurrence and captures 21. It also
                // needs one character before the name.
                Match m12 = Regex.Match(Setup.Trzba, re12, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m12.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.Dan1 = pom_decimal;
                pom_decimal = 0;

                /* zakl_dan2 */
                string re13 = "zakl_dan2=\\\"([^\\\"]*)\\\"";
                Match m13 = Regex.Match(Setup.Trzba, re13, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m13.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.ZaklDan2 = pom_decimal;
                pom_decimal = 0;

                /* dan2 */
                string re14 = "[^_]dan2=\\\"([^\\\"]*)\\\"";
                Match m14 = Regex.Match(Setup.Trzba, re14, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m14.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.Dan2 = pom_decimal;
                pom_decimal = 0;

                /* zakl_dan3 */
                string re15 = "zakl_dan3=\\\"([^\\\"]*)\\\"";
                Match m15 = Regex.Match(Setup.Trzba, re15, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m15.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.ZaklDan3 = pom_decimal;
                pom_decimal = 0;

                /* dan3 */
                string re16 = "[^_]dan3=\\\"([^\\\"]*)\\\"";
                Match m16 = Regex.Match(Setup.Trzba, re16, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m16.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.Dan3 = pom_decimal;
                pom_decimal = 0;

                /* rezim */
                int pom_int = 0;
                string re17 = "rezim=\\\"([^\\\"]*)\\\"";
                Match m17 = Regex.Match(Setup.Trzba, re17, RegexOptions.IgnoreCase);
                // Without AllowLeadingSign, a value such as -1 fails to parse, and Rezim keeps its
                // previous value.
                if (Int32.TryParse(m17.Groups[1].Value, NumberStyles.AllowDecimalPoint, new CultureInfo("en-US"), out pom_int)) Setup.Rezim = pom_int;

                /* zakl_nepodl_dph */
                string re18 = "zakl_nepodl_dph=\\\"([^\\\"]*)\\\"";
                Match m18 = Regex.Match(Setup.Trzba, re18, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m18.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.ZakladNepodlehaDPH = pom_decimal;
                pom_decimal = 0;

                /* cest_sluz */
                string re19 = "cest_sluz=\\\"([^\\\"]*)\\\"";
                Match m19 = Regex.Match(Setup.Trzba, re19, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m19.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.CestovniSluzby = pom_decimal;
                pom_decimal = 0;

                /* pouzit_zboz1 */
                string re20 = "pouzit_zboz1=\\\"([^\\\"]*)\\\"";
                Match m20 = Regex.Match(Setup.Trzba, re20, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m20.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.PouziteZbozi1 = pom_decimal;
                pom_decimal = 0;

                /* pouzit_zboz2 */
                string re21 = "pouzit_zboz2=\\\"([^\\\"]*)\\\"";
                Match m21 = Regex.Match(Setup.Trzba, re21, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m21.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.PouziteZbozi2 = pom_decimal;
                pom_decimal = 0;

                /* pouzit_zboz3 */
                string re22 = "pouzit_zboz3=\\\"([^\\\"]*)\\\"";
                Match m22 = Regex.Match(Setup.Trzba, re22, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m22.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.PouziteZbozi3 = pom_decimal;
                pom_decimal = 0;

                /* urceno_cerp_zuct */
                string re23 = "urceno_cerp_zuct=\\\"([^\\\"]*)\\\"";
                Match m23 = Regex.Match(Setup.Trzba, re23, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m23.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.UrcenoCerpZuct = pom_decimal;
                pom_decimal = 0;

                /* cerp_zuct */
                string re24 = "[^_]cerp_zuct=\\\"([^\\\"]*)\\\"";
                // The same [^_] guard keeps the tail of urceno_cerp_zuct from being read as
                // cerp_zuct.
                Match m24 = Regex.Match(Setup.Trzba, re24, RegexOptions.IgnoreCase);
                if (Decimal.TryParse(m24.Groups[1].Value, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, new CultureInfo("en-US"), out pom_decimal)) Setup.CerpZuct = pom_decimal;
            }
            catch (Exception ex)
            {
                WriteErrorMessage(ex);
            }
        }


        /// <summary>
        /// Appends one semicolon-separated audit line in code page 1250, built from the instance's
        /// results and Setup.PlayGround. Null format arguments print as nothing, so a field without
        /// a value leaves only its label, for example fik= when no FIK came back.
        /// </summary>
        private static void WriteToLogFile(String filename, JADU.EETXP eetMessage)
        {
            StreamWriter m_sw = null;
            try
            {
                // -99 marks the no-error case and is turned into null on the next lines, so chyba=
                // stays empty when oChyba is null.
                var defErrCode = (eetMessage.oChyba == null ? -99 : eetMessage.oChyba.kod);

                String kod = defErrCode.ToString();
                kod = (kod == "-99") ? null : kod;

                // Opening with append true adds to the existing log, or creates it if absent.
                m_sw = new StreamWriter(filename, true, Encoding.GetEncoding(1250));
                String LOG_TEMPLATE = "{0}; {1}; pgm=xp; fik={2}; bkp={3}; dat_prij={4}; uuid_zpravy={5}; dat_odmit={6}; chyba={7} {8}";
                // The reception time is logged only when there is no error object, and the
                // rejection time, taken as now, only when there is one.
                String LOG_MSG = String.Format(LOG_TEMPLATE
                                              , DateTime.Now
                                              , (Setup.PlayGround ? "pg" : null)
                                              , eetMessage.FIK
                                              , eetMessage.BKP.ToUpper()
                                              , (eetMessage.oChyba == null ? eetMessage.EETinOff : null)
                                              , eetMessage.UUID
                                              , (eetMessage.oChyba != null ? DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz") : null)
                                              , kod
                                              , RemoveDiacritism(eetMessage.Chyba_Text)
                                              );

                m_sw.WriteLine(LOG_MSG);
                m_sw.Close();
            }
            catch (Exception ex)
            {
                // Closing here releases the file before WriteErrorMessage ends the process.
                if (m_sw != null) m_sw.Close();
                WriteErrorMessage(ex);
            }
        }

        //----------------------------------------------------------------------------
        //
        //  Name        : Program.WriteResulToFile
        //  Input       : filename
        //  Output      : none
        //  Description : Zapsani vystupu do souboru
        //  Note        : 
        //  Modified    : 03.05.2017 opravena podminka, pokud se odesilala tzba v testovacim pozadavku z QAT na overeni frameworku
        //                17.08.2017 - odchyceni chyb nedostupnosti EET a nastaveni OnLine, nebo wwww adresa
        //              : 10.01.2020 - zapis informace a nedostupnosti EET serveru
        //                11.02.2020 - zapis potvrzovaciho bodu a casu
        //----------------------------------------------------------------------------
        private static void WriteResulToFile(String filename)
        {
            // Overwrites the file named by Setup.VystupniSoubor with eight CRLF-separated lines:
            // FIK, upper-case BKP, reception time, UUID, error time, error text, and then the two
            // parts of PKP. One extra line is added for each warning.
            try
            {
                m_sw = new StreamWriter(Setup.VystupniSoubor, false, Encoding.GetEncoding(1250));
                String fik        = null;
                String bkp        = null;
                String eetTime    = null;
                String chyba      = null;
                String s          = String.Empty;

                //test pouze je-li dostupny framework
                if (TEST_MODE_ONLY)
                {
                    // Five line breaks come before the message, so the message lands on line six
                    // of the file.
                    s = String.Format("{0}{0}{0}{0}{0}{1}", Environment.NewLine, "EETXP: .NET Framework 4.0  - OK");
                    m_sw.Write(s);
                    m_sw.Close();
                    return;
                }

                // With an error object, its code is placed before the text with diacritics
                // removed, so code 5 with text X gives "5 X".
                if (eet.oChyba != null)
                {
                    chyba = String.Format("{0} {1}", eet.oChyba.kod, RemoveDiacritism(eet.Chyba_Text));
                }
                else
                {
                    chyba = RemoveDiacritism( eet.Chyba_Text);
                }

                if (!String.IsNullOrEmpty(eet.PKP))
                {
                    // The first 171 characters of PKP become fik and the rest become bkp. PKP
                    // needs at least 171 characters; a shorter value throws and ends the run
                    // through WriteErrorMessage.
                    fik = eet.PKP.Substring(0, 171);
                    bkp = eet.PKP.Substring(171);
                }

                if (!String.IsNullOrEmpty(eet.Chyba_Text))
                {
                    // Any error text stamps the current time as the error time.
                    eetTime = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz");
                }

                // In verification mode, the first four lines are left empty, so each value keeps
                // the same line position in both modes.
                if (eet.Overeni == true)
                {
                    var msgTemplate = "{0}\r\n{1}\r\n{2}\r\n{3}\r\n{4}\r\n{5}\r\n{6}\r\n{7}";
                    s = String.Format(msgTemplate, null, null, null, null, eetTime, chyba, fik, bkp);
                }
                else
                {
                    var msgTemplate = "{0}\r\n{1}\r\n{2}\r\n{3}\r\n{4}\r\n{5}\r\n{6}\r\n{7}";
                    // An EETinOff equal to the text of the default DateTime is written as an empty
                    // line.
                    s = String.Format(msgTemplate, eet.FIK, eet.BKP.ToUpper(), (eet.EETinOff== "0001-01-01T00:00:00+00:00"?null : eet.EETinOff), eet.UUID, eetTime, chyba, fik, bkp);
                }

                //Pokud nejsou validacni chyby zapisuji se zde vystupy varovani, ktere se v osetrovane verzi knihovny neobjevuji
                if (eet.oVar != null)
                {
                    // Only the first text of each warning is appended, after its code.
                    foreach (var varovani in eet.oVar)
                    {
                        s += String.Format("\r\n{0} {1}", varovani.kod_varov, varovani.Text[0]);
                    }
                }
                m_sw.Write(s);
                m_sw.Close();
            }
            catch (Exception ex)
            {
                if (m_sw != null) m_sw.Close();
                WriteErrorMessage(ex);
            }
        }

        //----------------------------------------------------------------------------
        //
        //  Name        : Program.WriteErrorMessage
        //  Input       : ex
        //  Output      : none
        //  Description : Zapsani chyboveho hlaseni do MessageBoxu a ukonceni programu
        //  Note        : 
        //  Modified    : 
        //----------------------------------------------------------------------------
        private static void WriteErrorMessage(Exception ex)
        {
            // Shows the exception message and then ends the process with exit code 1, so no caller
            // continues after calling it.
            MessageBox.Show(String.Format("V programu došlo k výjimce: \n{0}\nKliknutím na tlačítko OK program ukončíte ...", ex.Message), "Účto EET XP", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            Environment.Exit(1);
        }

        //----------------------------------------------------------------------------
        //
        //  Name        : Program.IsTestFrameworkOnly
        //  Input       : filename
        //  Output      : Boolean
        //  Description : Kontrola, jestli se probehlo pouze testovani verze .net frameworku
        //  Note        : Vstupni soubor je pouze jednoradkovy a zadane hodnoty nektere maji nasobky
        //  Modified    : 03.05.2017
        //----------------------------------------------------------------------------
        private static Boolean IsTestFrameworkOnly(String filename)
        {
            int LineCount = 0;
            Boolean frm_only = false;
            try
            {
                // ReadAllLines counts lines independently of the StreamReader that LoadData holds
                // open. At most one line, including an empty file with zero lines, means framework
                // test mode.
                LineCount = File.ReadAllLines(filename).Count();
                frm_only = LineCount <= 1;
                TEST_MODE_ONLY = frm_only;
            }
            catch (Exception ex)
            {
                WriteErrorMessage(ex);
            }
            return frm_only;
        }



        //----------------------------------------------------------------------------
        //
        //  Name        : Program.LibraryExists
        //  Input       : filename
        //  Output      : Boolean
        //  Description : Kontrola, jestli na disku existuje cesta k souboru
        //  Note        : 
        //  Modified    : 04.02.2020
        //----------------------------------------------------------------------------
        private static Boolean LibraryExists(String filename)
        {
            // Checks only that the file is present; Main reads the version separately after this
            // returns true.
            return File.Exists(filename);
        }


        //----------------------------------------------------------------------------
        //
        //  Name        : Program.RemoveDiacritism
        //  Input       : Text
        //  Output      : String
        //  Description : Odstrani z textu retezce i diakritiku
        //  Note        : 
        //  Modified    : 13.12.2020
        //----------------------------------------------------------------------------
        private static string RemoveDiacritism(String Text)
        {
            //Util.odstranit_diakritiku samotnou nechtlo odstranit prazdny chybovny reazec, tudiz doplneno iba zde
            if (string.IsNullOrEmpty(Text)) return null;

            // FormD splits a letter such as č into c plus a combining caron. Dropping the
            // NonSpacingMark characters and recomposing with FormC leaves plain letters, so Účet
            // becomes Ucet.
            var normalizedString = Text.Normalize(NormalizationForm.FormD);
            var stringBuilder    = new StringBuilder();

            for (int i = 0; i < normalizedString.Length; i++)
            {
                // Only combining marks are removed; letters, digits, spaces and punctuation pass
                // through unchanged.
                if (CharUnicodeInfo.GetUnicodeCategory(normalizedString[i]) != UnicodeCategory.NonSpacingMark) stringBuilder.Append(normalizedString[i]);
            }
            return stringBuilder.ToString().Normalize(NormalizationForm.FormC);
        }


    }

    //Typ knihoven pro aplikaci
    public class ReqLibrary
    {
        /// <summary>
        /// Filled in Main from the loaded assembly and compared as a string with RequiredVersion.
        /// </summary>
        public String CurrenVersion { get; set; }
        public String RequiredVersion { get; set; }
        public String LibName { get; set; }
    }
}
