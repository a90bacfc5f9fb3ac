using System.Collections.Generic;

namespace SOLTEDOR.HelpFunctions.Tools
{
   /// <summary>
   /// Equality comes from the delegate; hashing returns one constant value, so hashed collections
   /// always fall back to the delegate to decide whether items are equal.
   /// </summary>
   public class LambdaComparer<T> : IEqualityComparer<T>
    {
        private System.Func<T, T, bool> _Comparer;
        
        public LambdaComparer(System.Func<T, T, bool> comparer)
       {
           _Comparer = comparer;
       }
       
       public bool Equals(T x, T y)
       {
           return _Comparer(x, y);
       }
              
       public int GetHashCode(T obj)
       {
           // Same hash for every item, including null.
           return 0;
       }
   }
}
