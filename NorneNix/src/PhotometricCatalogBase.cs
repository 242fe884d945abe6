/*
 * Declares a plain data holder for catalog stars: the nested enum names the catalogs a star can
 * come from, and the nested class carries one star's identifiers, position, per-band values and
 * flags as public fields with no logic.
 */
namespace NorneNix
{
    public class PhotometricCatalogBase
    {
        public enum CatalogSource
        {
            /// <summary>
            /// Members take consecutive integer values starting at 0, so inserting one above others
            /// changes the numeric value of Source for those after it.
            /// </summary>
            UCAC4,
            AUID,
            APASS_DR10,
            Panstarrs,
            Gaia
        }
        public class PhotometricCatalogStar
        {
            public string Id;
            public CatalogSource Source;
            public string Label;
            public double RAd;
            public double DEd;
            public int TwoMassId;
            /// <summary>
            /// Fields left unset keep the defaults 0, false or null, so a value of 0 here cannot be
            /// told apart from one never assigned.
            /// </summary>
            public double Jmag;
            public double Hmag;
            public double Kmag;
            public double J_sig;
            public double H_sig;
            public double K_sig;
            public double Bmag;
            public double Vmag;
            public double BigRmag;
            public double BigImag;
            public double gmag;
            public double rmag;
            public double imag;
            public double zmag;
            public double B_sig;
            public double V_sig;
            public double BigR_sig;
            public double BigI_sig;
            public double g_sig;
            public double r_sig;
            public double i_sig;
            public double z_sig;
            public bool Bcalc;
            public bool Vcalc;
            public bool BigRcalc;
            public bool BigIcalc;
            public bool gcalc;
            public bool rcalc;
            public bool icalc;
            public bool zcalc;
            public string Comment;
        }
    }
}
