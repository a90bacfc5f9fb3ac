using System.Collections.Generic;

namespace SOLTEDOR.HelpFunctions.Tools
{
   /// <summary>
   /// Equality comes from the delegate, but hashing uses the object's own GetHashCode, so items the
   /// delegate calls equal but with different hashes are treated as distinct by hashed collections.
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
           // Throws for null items.
           return obj.GetHashCode();
       }
   }
}
