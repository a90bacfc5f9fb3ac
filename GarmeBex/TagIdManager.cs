/*
 * Converts tag ids between a 16-character seal form and a dotted dombox form made of a 3-character
 * prefix and 14 characters. The constructor normalizes the configured prefixes to fixed widths.
 * Both conversions compare the leading characters of an id with those prefixes to decide which
 * prefix to write. When the reverse flag is set, the 14 characters are written in reversed
 * two-character pairs; this reordering undoes itself, so the two methods stay inverse.
 */
using System;
using System.Linq;

namespace GarmeBex
{
    public class TagIdManager
    {
        private bool _EniqReverseId;
        private string _DesPhysPrefix;
        private string _EniqTagPrefix;
        private string _SealTagPrefix;

        /// <summary>
        /// When the seal prefix is "*", normalization keeps it and SealTagIdToDomboxTagId always
        /// uses the Eniq prefix.
        /// </summary>
        public const string SealTagPrefixNarrowingMode = "*";

        /// <summary>
        /// desPhysPrefix ends up exactly 3 characters: null or empty gives "000", "7" gives "007",
        /// and "12345" keeps its last three, "345".
        /// </summary>
        public TagIdManager(string sealTagPrefix, string desPhysPrefix, string EniqTagPrefix, bool eniqReverseId)
        {
            _SealTagPrefix = GetSealTagPrefixNormalized(sealTagPrefix);

            if (string.IsNullOrEmpty(desPhysPrefix))
            {
                desPhysPrefix = "000";
            }

            if (desPhysPrefix.Length < 3)
            {
                desPhysPrefix = desPhysPrefix.PadLeft(3, '0');
            }

            if (desPhysPrefix.Length > 3)
            {
                desPhysPrefix = desPhysPrefix.Substring(desPhysPrefix.Length - 3);
            }

            _DesPhysPrefix = desPhysPrefix;

            // The Eniq prefix is forced to one dot and 3 upper-case characters. "e1" becomes "E1."
            // and "1" becomes "01.". "A.B.C" loses its dots to "ABC." and is then cut to "BC.".
            if (string.IsNullOrEmpty(EniqTagPrefix))
            {
                EniqTagPrefix = "47.";
            }

            if (!EniqTagPrefix.Contains('.'))
            {
                EniqTagPrefix = EniqTagPrefix + ".";
            }

            if (EniqTagPrefix.Count(x => x == '.') > 1)
            {
                EniqTagPrefix = EniqTagPrefix.Replace(".", "");
                EniqTagPrefix = EniqTagPrefix + ".";
            }

            if (EniqTagPrefix.Length < 3)
            {
                EniqTagPrefix = EniqTagPrefix.PadLeft(3, '0');
            }

            if (EniqTagPrefix.Length > 3)
            {
                EniqTagPrefix = EniqTagPrefix.Substring(EniqTagPrefix.Length - 3);
            }

            _EniqTagPrefix = EniqTagPrefix.ToUpperInvariant();

            _EniqReverseId = eniqReverseId;
        }

        public static string GetSealTagPrefixNormalized (string sealTagPrefixRaw)
        {
            if (sealTagPrefixRaw == SealTagPrefixNarrowingMode)
            {
                return sealTagPrefixRaw;
            }

            if (string.IsNullOrEmpty(sealTagPrefixRaw))
            {
                return "00";
            }

            if (sealTagPrefixRaw.Length < 2)
            {
                return sealTagPrefixRaw.PadLeft(2, '0');
            }

            if (sealTagPrefixRaw.Length > 2)
            {
                return sealTagPrefixRaw.Substring(sealTagPrefixRaw.Length - 2);
            }

            return sealTagPrefixRaw;
        }

        public bool EniqReverseId
        {
            get
            {
                return _EniqReverseId;
            }
        }

        public string EniqTagPrefix
        {
            get
            {
                return _EniqTagPrefix;
            }
        }

        public string DesPhysPrefix
        {
            get
            {
                return _DesPhysPrefix;
            }
        }

        public string SealTagPrefix
        {
            get
            {
                return _SealTagPrefix;
            }
        }

        /// <summary>
        /// Pads or cuts the id to its last 16 characters. It keeps the configured Eniq prefix when
        /// the first two characters equal the seal prefix, the first three equal the des prefix, or
        /// the seal prefix is "*"; otherwise it uses the id's own first two characters plus a dot.
        /// With seal prefix "01", Eniq "47." and reversal on, "01AABBCCDDEEFF11" becomes
        /// "47.11FFEEDDCCBBAA" and "99AABBCCDDEEFF11" becomes "99.11FFEEDDCCBBAA".
        /// </summary>
        public string SealTagIdToDomboxTagId(string sealTagId)
        {
            string domboxId = string.Empty;
            string prefix;

            if (string.IsNullOrEmpty(sealTagId))
            {
                sealTagId = "0000000000000000";
            }

            if (sealTagId.Length < 16)
            {
                sealTagId = sealTagId.PadLeft(16, '0');
            }

            if (sealTagId.Length > 16)
            {
                sealTagId = sealTagId.Substring(sealTagId.Length - 16);
            }

            prefix = _EniqTagPrefix;

            if ((sealTagId.Substring(0, 2) != _SealTagPrefix) && (sealTagId.Substring(0, 3) != _DesPhysPrefix) && _SealTagPrefix != SealTagPrefixNarrowingMode)
            {
                prefix = sealTagId.Substring(0, 2) + ".";
            }

            string ppPhys = sealTagId.Substring(2, 14);

            if (_EniqReverseId)
            {
                domboxId = prefix + ppPhys.Substring(12, 2) + ppPhys.Substring(10, 2) + ppPhys.Substring(8, 2) + ppPhys.Substring(6, 2) + ppPhys.Substring(4, 2) + ppPhys.Substring(2, 2) + ppPhys.Substring(0, 2);
            }
            else
            {
                domboxId = prefix + ppPhys;
            }

            return domboxId;
        }

        public string DomboxTagIdToSealTagId(string domboxTagId)
        {
            string prefix = string.Empty;
            string numPhys = string.Empty;
            string sealId = string.Empty;

            if (string.IsNullOrEmpty(domboxTagId))
            {
                domboxTagId = _EniqTagPrefix + "00000000000000";
            }

            // The first 3 characters are taken as the prefix and skipped; an input shorter than 3
            // characters makes Substring throw ArgumentOutOfRangeException.
            numPhys = domboxTagId.Substring(3);

            if (numPhys.Length < 14)
            {
                numPhys = numPhys.PadLeft(14, '0');
            }

            if (numPhys.Length > 14)
            {
                numPhys = numPhys.Substring(numPhys.Length - 14);
            }

            if (_EniqReverseId)
            {
                numPhys = numPhys.Substring(12, 2) + numPhys.Substring(10, 2) + numPhys.Substring(8, 2) + numPhys.Substring(6, 2) + numPhys.Substring(4, 2) + numPhys.Substring(2, 2) + numPhys.Substring(0, 2);
            }

            prefix = GetPrefixForSealId(domboxTagId, numPhys);

            sealId = prefix + numPhys;

            return sealId;
        }

        /// <summary>
        /// With "*" configured and a matching Eniq prefix, the seal id starts with "*", giving 15
        /// characters. Under the Eniq prefix (or E3. or E4. when it is E1.), a first character
        /// equal to the des prefix's third restores the des prefix: des "123" and "3ABC..." give
        /// "12" + "3ABC...". Any other dombox prefix keeps its two characters, so "99." gives "99".
        /// </summary>
        private string GetPrefixForSealId (string domboxTagId, string numphys)
        {
            string prefixDomboxId = domboxTagId.Substring(0, 3).ToUpperInvariant();

            if ((_SealTagPrefix == SealTagPrefixNarrowingMode) && (prefixDomboxId == _EniqTagPrefix))
            {
                return _SealTagPrefix ;
            }

            if ((prefixDomboxId == _EniqTagPrefix) || ((prefixDomboxId == "E3.") && (_EniqTagPrefix == "E1."))
                    || ((prefixDomboxId == "E4.") && (_EniqTagPrefix == "E1.")))
            {
                if (numphys.Substring(0, 1) == _DesPhysPrefix.Substring(2, 1))
                {
                    return _DesPhysPrefix.Substring(0, 2) ;
                }
                else
                {
                    return _SealTagPrefix ;
                }
            }
            else
            {
                return prefixDomboxId.Substring(0, 2) ;
            }
        }
    }
}
