/*
 * Keeps one process-wide set of values, each in a private static field behind a plain getter and
 * setter with no validation, conversion or cross-checks. Callers write values here and other code
 * reads them back later, so the class acts as shared state and computes nothing. A value written
 * anywhere is seen everywhere until it is overwritten, and nothing resets it between uses. Fields
 * without an initializer start at their type defaults: null for strings, 0 for decimals and int,
 * false for bools.
 */
using System.Windows.Forms;

namespace EETXP
{
    /// <summary>
    /// Being static, the class cannot be instantiated, so there is exactly one copy of each value
    /// per application domain, and two independent sets of values cannot be held side by side.
    /// </summary>
    public static class Setup
    {
        /// <summary>
        /// Nothing here assigns it, so readers get null until some caller sets it.
        /// </summary>
        static string _vystupniSoubor;
        public static string VystupniSoubor
        {
            get
            {
                return _vystupniSoubor;
            }
            set
            {
                _vystupniSoubor =value;
            }
        }

        /// <summary>
        /// CertFile, CertPassword and CertFromFile are independent fields, and setting CertFromFile
        /// to true does not check that the other two were filled in, so callers must set all three
        /// consistently.
        /// </summary>
        static string _certFile;
        public static string CertFile
        {
            get
            {
                return _certFile;
            }
            set
            {
                _certFile=value;
            }
        }

        static string _certPassword;
        public static string CertPassword
        {
            get
            {
                return _certPassword;
            }
            set
            {
                _certPassword = value;
            }
        }

        static bool _certFromFile;
        public static bool CertFromFile
        {
            get
            {
                return _certFromFile;
            }
            set
            {
                _certFromFile = value;
            }
        }

        /// <summary>
        /// The explicit false initializer matches the bool default, as it does for _overeni and
        /// _playGround.
        /// </summary>
        static bool _onLine = false;
        public static bool OnLine
        {
            get
            {
                return _onLine;
            }
            set
            {
                _onLine = value;
            }
        }

        static bool _prvniZaslani;
        public static bool PrvniZaslani 
        {
            get
            {
                return _prvniZaslani;
            }
            set
            {
                _prvniZaslani = value;
            }
        }

        static bool _overeni = false;
        public static bool Overeni
        {
            get
            {
                return _overeni;
            }
            set
            {
                _overeni = value;
            }
        }
        /// <summary>
        /// The setter stores any string it is given, including null, with no format or length
        /// check, as does every string property in this class.
        /// </summary>
        static string _dicPoplatnika;
        /// <summary>
        /// DIC poplatnika
        /// </summary>
        public static string DicPoplatnik
        {
            get
            {
                return _dicPoplatnika;
            }
            set
            {
                _dicPoplatnika = value;
            }
        }

        static string _dicPoverujiciho;
        /// <summary>
        /// DIC poverujiciho poplatnika
        /// </summary>
        public static string DicPoverujici
        {
            get
            {
                return _dicPoverujiciho;
            }
            set
            {
                _dicPoverujiciho = value;
            }
        }
        static string _idProvozovny;
        /// <summary>
        /// idProvozovny
        /// </summary>
        public static string IdProvoz
        {
            get
            {
                return _idProvozovny;
            }
            set
            {
                _idProvozovny =value;
            }
        }

        static string _idPokladny;
        /// <summary>
        /// id Pokladny
        /// </summary>
        public static string IdPokladna
        {
            get
            {
                return _idPokladny;
            }
            set
            {
                _idPokladny = value;
            }
        }

        /// <summary>
        /// Kept as a string, so characters such as leading zeros survive unchanged, and nothing
        /// here advances or checks it between uses.
        /// </summary>
        static string _cisloDokladu;
        public static string CisloDokladu
        {
            get
            {
                return _cisloDokladu;
            }
            set
            {
                _cisloDokladu = value;
            }
        }

        /// <summary>
        /// Stored as text rather than DateTime, so no date format is enforced here, and any reader
        /// must parse it with the same convention the writer used.
        /// </summary>
        static string _datumTrzby;
        public static string DatumTrzby
        {
            get
            {
                return _datumTrzby;
            }
            set
            {
                _datumTrzby = value;
            }
        }

        /// <summary>
        /// Decimal keeps amounts in base ten, so a value like 0.1 is stored exactly. Nothing here
        /// ties CelkovaTrzba to the component amounts. For example, setting ZaklDan1 = 100 and Dan1
        /// = 21 leaves CelkovaTrzba at its previous value, which is 0 if it was never set, so the
        /// caller must keep the total in step.
        /// </summary>
        static decimal _celkovaTrzba;
        public static decimal CelkovaTrzba
        {
            get
            {
                return _celkovaTrzba;
            }
            set
            {
                _celkovaTrzba = value;
            }
        }

        /// <summary>
        /// The numbered families ZaklDan1..3, Dan1..3 and PouziteZbozi1..3 are separate fields, and
        /// no code here links index 1 of one family to index 1 of another.
        /// </summary>
        static decimal _zaklDPH1;
        public static decimal ZaklDan1
        {
            get
            {
                return _zaklDPH1;
            }
            set
            {
                _zaklDPH1 = value;
            }
        }

        static decimal _zaklDPH2;
        public static decimal ZaklDan2
        {
            get
            {
                return _zaklDPH2;
            }
            set
            {
                _zaklDPH2 = value;
            }
        }

        static decimal _zaklDPH3;
        public static decimal ZaklDan3
        {
            get
            {
                return _zaklDPH3;
            }
            set
            {
                _zaklDPH3 = value;
            }
        }

        static decimal _zakladNepodlehaDPH;
        public static decimal ZakladNepodlehaDPH
        {
            get
            {
                return _zakladNepodlehaDPH;
            }
            set
            {
                _zakladNepodlehaDPH = value;
            }
        }

        /// <summary>
        /// A decimal is 16 bytes, and its reads and writes are not guaranteed atomic, so values
        /// shared across threads need outside locking.
        /// </summary>
        static decimal _DPH1;
        public static decimal Dan1
        {
            get
            {
                return _DPH1;
            }
            set
            {
                _DPH1 = value;
            }
        }

        static decimal _DPH2 ;
        public static decimal Dan2
        {
            get
            {
                return _DPH2;
            }
            set
            {
                _DPH2 = value;
            }
        }

        static decimal _DPH3 ;
        public static decimal Dan3
        {
            get
            {
                return _DPH3;
            }
            set
            {
                _DPH3 = value;
            }
        }

        static decimal _cestovniSluzby;
        public static decimal CestovniSluzby
        {
            get
            {
                return _cestovniSluzby;
            }
            set
            {
                _cestovniSluzby = value;
            }
        }

        static decimal _pouziteZbozi1;
        public static decimal PouziteZbozi1 
        {
            get
            {
                return _pouziteZbozi1;
            }
            set
            {
                _pouziteZbozi1 = value;
            }
        }

        static decimal _pouziteZbozi2;
        public static decimal PouziteZbozi2
        {
            get
            {
                return _pouziteZbozi2;
            }
            set
            {
                _pouziteZbozi2 = value;
            }
        }

        static decimal _pouziteZbozi3;
        public static decimal PouziteZbozi3
        {
            get
            {
                return _pouziteZbozi3;
            }
            set
            {
                _pouziteZbozi3 = value;
            }
        }

        /// <summary>
        /// UrcenoCerpZuct and CerpZuct are distinct fields, and setting one leaves the other
        /// unchanged.
        /// </summary>
        static decimal _urcenoCerpZuct;
        public static decimal UrcenoCerpZuct
        {
            get
            {
                return _urcenoCerpZuct;
            }
            set
            {
                _urcenoCerpZuct = value;
            }
        }

        static decimal _cerpZuct;
        public static decimal CerpZuct
        {
            get
            {
                return _cerpZuct;
            }
            set
            {
                _cerpZuct = value;
            }
        }
        /// <summary>
        /// Any int is accepted, including negatives, and this class defines no allowed set of
        /// values.
        /// </summary>
        static int _rezim =0;
        
        public static int Rezim
        {
            get
            {
                return _rezim;
            }
            set
            {
                _rezim = value;
            }
        }

        /// <summary>
        /// This string is separate from the decimal CelkovaTrzba, and writing one does not update
        /// the other, so the two can disagree.
        /// </summary>
        static string _trzba;
        public static string Trzba
        {
            get
            {
                return _trzba;
            }
            set
            {
                _trzba = value;
            }
                
        }


        /// <summary>
        /// Like the other flags, it keeps whatever was last assigned for the rest of the process.
        /// </summary>
        static bool _playGround = false;
        public static bool PlayGround
        {
            get
            {
                return _playGround;
            }
            set
            {
                _playGround = value;
            }
        }
    }
}
