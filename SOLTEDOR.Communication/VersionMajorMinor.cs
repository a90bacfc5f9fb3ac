using System;

namespace SOLTEDOR.Communication
{
    /// <summary>
    /// Marked serializable so instances can pass through runtime serialization.
    /// </summary>
    [Serializable]
    public struct VersionMajorMinor : IComparable, IComparable<VersionMajorMinor>, IEquatable<VersionMajorMinor>    {
        
        public int Major { get; } 
        public int Minor { get; }  
        
        public VersionMajorMinor(int major, int minor) : this() {
           Major = major;
           Minor = minor;
        }
        
        public override string ToString() {
            return $"{Major}.{Minor}";
        }       
     

        /// <summary>
        /// Produces the same text as ToString. Converting back gives the same version, including
        /// the negative fallbacks, e.g. -1.-1 becomes "-1.-1" and then -1.-1 again.
        /// </summary>
        public static implicit operator string(VersionMajorMinor version) {
            return $"{version.Major}.{version.Minor}";
        }


        /// <summary>
        /// Null or empty text gives 0.0. Text without exactly one dot gives -1.-1 (e.g. "12" or
        /// "1.2.3"). A part that fails to parse becomes -2 on its own, e.g. "3.x" gives 3.-2.
        /// </summary>
        public static implicit operator VersionMajorMinor(string version) {
            if (String.IsNullOrEmpty(version))
                return new VersionMajorMinor(0, 0);

            var parts = version.Split('.');
            var part1 = 0;
            var part2 = 0;

            if (parts.Length != 2)
                return new VersionMajorMinor(-1, -1); 
            
            // TryParse leaves the out value at 0 on failure, so -2 must be set explicitly to tell
            // a bad part from a real zero.
            if (!Int32.TryParse(parts[0], out part1))
                part1 = -2;
            if (!Int32.TryParse(parts[1], out part2))
                part2 = -2;

            return new VersionMajorMinor(part1, part2);
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <returns>
        /// true if the specified object  is equal to the current object; otherwise, false.
        /// </returns>
        /// <param name="obj">The object to compare with the current object. </param><filterpriority>2</filterpriority>
        public override bool Equals(object obj) {
            // Null or another type compares unequal here, unlike CompareTo(object).
            if (!(obj is VersionMajorMinor))
                return false;

            return Equals((VersionMajorMinor) obj);
        }

        /// <summary>
        /// Indicates whether the current object is equal to another object of the same type.
        /// </summary>
        /// <returns>
        /// true if the current object is equal to the <paramref name="other"/> parameter; otherwise, false.
        /// </returns>
        /// <param name="other">An object to compare with this object.</param>
        public bool Equals(VersionMajorMinor other) {
            return (Major == other.Major) && (Minor == other.Minor);
        }
        /// <summary>
        /// Compares two versions for equality.
        /// </summary>
        /// <returns>
        /// True if <paramref name="version1"/> and <paramref name="version2"/> have the same major and minor parts; otherwise, false.
        /// </returns>
        /// <param name="version1">The first version to compare. </param><param name="version2">The second version to compare. </param><filterpriority>3</filterpriority>
        public static bool operator==(VersionMajorMinor version1, VersionMajorMinor version2) {
            return version1.Equals(version2);
        }
        /// <summary>
        /// Compares two versions for inequality.
        /// </summary>
        /// <returns>
        /// True if <paramref name="version1"/> and <paramref name="version2"/> differ in the major or minor part; otherwise, false.
        /// </returns>
        /// <param name="version1">The first version to compare. </param><param name="version2">The second version to compare. </param><filterpriority>3</filterpriority>
        public static bool operator!=(VersionMajorMinor version1, VersionMajorMinor version2) {
            return !version1.Equals(version2);
        }
      
        /// <summary>
        /// All four ordering operators defer to CompareTo, so they agree with sorting.
        /// </summary>
        public static bool operator <(VersionMajorMinor left, VersionMajorMinor right) {
            return left.CompareTo(right) < 0;
        }

        public static bool operator >(VersionMajorMinor left, VersionMajorMinor right) {
            return left.CompareTo(right) > 0;
        }

        public static bool operator <=(VersionMajorMinor left, VersionMajorMinor right) {
            return left.CompareTo(right) <= 0;
        }

        public static bool operator >=(VersionMajorMinor left, VersionMajorMinor right) {
            return left.CompareTo(right) >= 0;
        }

        
        /// <summary>
        /// Serves as the default hash function. 
        /// </summary>
        /// <returns>
        /// A hash code for the current object.
        /// </returns>
        /// <filterpriority>2</filterpriority>
        public override int GetHashCode() {
            // Uses only Major and Minor, so versions that are equal always hash alike; e.g. 1.2
            // hashes to 3.
            return Major ^ Minor;
        }
      
        /// <summary>
        /// Compares the current instance with another object of the same type and returns an integer that indicates whether the current instance precedes, follows, or occurs in the same position in the sort order as the other object.
        /// </summary>
        /// <returns>
        /// A value that indicates the relative order of the objects being compared. The return value has these meanings: Value Meaning Less than zero This instance precedes <paramref name="obj"/> in the sort order. Zero This instance occurs in the same position in the sort order as <paramref name="obj"/>. Greater than zero This instance follows <paramref name="obj"/> in the sort order.
        /// </returns>
        /// <param name="obj">An object to compare with this instance. </param>
        public int CompareTo(object obj) {
            // obj must be a boxed VersionMajorMinor; null or any other type throws instead of
            // returning an order.
            var vobj = (VersionMajorMinor)obj;
            return CompareTo(vobj);
        }

        /// <summary>
        /// Compares the current object with another object of the same type.
        /// </summary>
        /// <returns>
        /// A 32-bit signed integer that indicates the relative order of the objects being compared. The return value has the following meanings: Value Meaning Less than zero This object is less than the <paramref name="other"/> parameter.Zero This object is equal to <paramref name="other"/>. Greater than zero This object is greater than <paramref name="other"/>. 
        /// </returns>
        /// <param name="other">An object to compare with this object.</param>
        public int CompareTo(VersionMajorMinor other) {
            // Major decides the order. Minor is compared only when the majors match. E.g. 2.0 vs
            // 1.9 gives 1, and 1.3 vs 1.5 gives -2. Callers should rely only on the sign.
            var diffMajor = Major - other.Major;

            if (diffMajor != 0)
                return diffMajor;

            var diffMinor = Minor - other.Minor;

            return diffMinor;
        }       
    }
}
