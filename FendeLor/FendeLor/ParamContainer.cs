using System;
using System.Collections.Generic;

namespace FendeLor
{
    /// <summary>
    /// Permet d'extraire les paramètres d'une chaine de caractère au format "[paramètre=valeur,]" (la virgule ou le retour à la ligne séparent les paires)
    /// Les paramètres sont débarrassés des espaces en queue et tête et mis en minuscules ; les caractères espace, tabulation, " et ' sont retirés en queue et tête des valeurs
    /// Les doublons des paramètres ou des valeurs ne génèrent pas d'erreur, seul la premiere occurence est considéré
    /// </summary>
    public class ParamContainer
    {
        public ParamContainer(String s)
        {
            parametersSource = s;
        }
        
		public delegate bool VisitHandler(string key,string value);

        /// <summary>
        /// The source is parsed on first access and then cleared, so later reads reuse the same
        /// list.
        /// </summary>
        protected List<KeyValuePair<string, string>> Parameters
        {
            get
            {
                if (parametersSource != null || parameters == null)
                {
                    parameters = Extract(parametersSource);
                    parametersSource = null;
                }

                return parameters;
            }
        }

        private static string NormalizeKey(string s)
        {
            return s.Trim().ToLowerInvariant();
        }

        private static string NormalizeValue(string s)
        {
            return s.Trim(new char[] { ' ', '\t', '\'', '"' });
        }

        private static List<KeyValuePair<string, string>> Extract(string parameterSource)
        {
            List<KeyValuePair<string, string>> list = new List<KeyValuePair<string, string>>();

            if(string.IsNullOrEmpty(parameterSource))
            {
                return list;
            }

            // Commas and line feeds both end a pair, so a value cannot contain either one.
            foreach (string pair in parameterSource.Split(new char[] { ',', '\n' }))
            {
                string[] param2value = pair.Split(new char[] { '=' });

                // Pieces without exactly one '=' are ignored, including empty pieces.
                if (param2value.Length == 2)
                {
                    list.Add(new KeyValuePair<string, string>(NormalizeKey(param2value[0]), NormalizeValue(param2value[1])));
                }
            }
            
            return list;
        }

        public bool Exists(string key)
        {
            string normalizedKey = NormalizeKey(key);

            // Keys are compared after the same trimming and lower-casing used when parsing, so
            // lookups ignore case.
            return Parameters.Exists(p => p.Key == normalizedKey);
        }


        public T GetValue<T>(string key) where T:IConvertible
        {
            if(string.IsNullOrEmpty(key))
            {
                throw new ArgumentException("Cannot search a empty parameter", "key");
            }

            string normalizedKey = NormalizeKey(key);

            // Find returns the first match, so a duplicated key yields its first value. When
            // nothing matches it returns a default pair whose Key is null.
            KeyValuePair<string, string> pair = Parameters.Find(p => p.Key == normalizedKey);

            if(pair.Key == null)
            {
                throw new ArgumentException("Parameter not found", key);
            }

            // The conversion uses the current culture, so the decimal separator accepted depends
            // on the machine.
            return (T)Convert.ChangeType(pair.Value, typeof(T));
        }

        public T GetValueOrDefault<T>(string key) where T : IConvertible
        {
            // Un paramètre absent ou impossible à convertir donne la valeur par défaut du type demandé
            try
            {
                return GetValue<T>(key);                
            }
            catch(ArgumentException){}
            catch(FormatException){}
            catch(OverflowException){}
            catch(InvalidCastException){}

            return default(T);
        }

        /// <summary>
        /// Pairs are visited in source order, and visiting stops as soon as the handler returns
        /// false.
        /// </summary>
        public void Visit(VisitHandler h)
        {
            foreach (KeyValuePair<string, string> pair in Parameters)
            {
                if (!h(pair.Key, pair.Value))
                {
                    break;
                }
            }
        }

		/// <summary>
		/// The handler is called only for keys that pass the predicate, and only its false return
		/// stops the walk.
		/// </summary>
		public void VisitSomeKeys(VisitHandler h,Predicate<string> p)
		{
            foreach (KeyValuePair<string, string> pair in Parameters)
			{
				if ( p(pair.Key) && (!h(pair.Key, pair.Value)))
				{
					break;
				}
			}
		}  
  
        /// <summary>
        /// Keys are returned in source order and may include duplicates.
        /// </summary>
        public List<string> GetKeys()
        {
            List<string> keys = new List<string>();
            foreach (KeyValuePair<string, string> pair in Parameters)
            {
                keys.Add(pair.Key);
            }

            return keys;
        }

		#region attribute
        private string parametersSource;
        private List<KeyValuePair<string, string>> parameters; 
		#endregion
    }
}
