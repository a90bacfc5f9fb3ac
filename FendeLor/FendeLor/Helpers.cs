using System;
using System.Net;
using System.Reflection;

namespace FendeLor
{
    /// <summary>
    /// Lots of static functions
    /// </summary>
    public class Helpers
    {
        /// <remarks>
        /// Returns first Ip address of current host
        /// </remarks>
        public static IPAddress GetLocalIpAddress()
        {
            try
            {
                // Addresses come in DNS resolver order, which may put an IPv6 or loopback address
                // first.
                IPAddress[] addresses = Dns.GetHostAddresses(Dns.GetHostName());
                if (addresses.Length > 0)
                    return addresses[0];
                else
                    return IPAddress.None;
            }
            catch
            {
                // host has no network interfaces
                return IPAddress.None;
            }
        }

        public delegate Boolean VisitObjectPropertiesHandler(String propname, Type proptype, Object propvalue);

        /// <summary>
        /// Visits all properties and public fields of the given object. Can be used in a generic way.
        /// e.g. Helpers.VisitObject(this, delegate(String prop, Type t, Object o){ Console.WriteLine(prop); return true; });
        /// </summary>
        /// <param name="o">The object whose properties are visited</param>
        /// <param name="vh">A handler that is called for each property</param>
        public static void VisitObject<T>(T o, VisitObjectPropertiesHandler vh)
        {
            VisitObjectProperties<T>(o, vh);
            VisitObjectMembers(o, vh);
        }


        /// <summary>
        /// Visits all properties of the given object. Can be used in a generic way.
        /// e.g. Helpers.VisitObjectProperties&lt;MyType&gt;(this, delegate(String prop, Type t, Object o){ Console.WriteLine(prop); return true; });
        /// </summary>
        /// <param name="o">The object whose properties are visited</param>
        /// <param name="vh">A handler that is called for each property</param>
        public static void VisitObjectProperties<T>(object o, VisitObjectPropertiesHandler vh)
        {
            // Properties are taken from T, not from the runtime type of o, so properties that only
            // a subclass adds are not visited.
            PropertyInfo[] properties = typeof(T).GetProperties();

            foreach (PropertyInfo prop in properties)
            {
                // Arrays, indexers and write-only properties are not read; the handler gets the
                // placeholder text in their place.
                if (prop.PropertyType.IsArray || prop.GetIndexParameters().Length > 0 || !prop.CanRead)
                {
                    // A handler returning false stops the whole visit, not just this property.
                    if (!vh(prop.Name, prop.PropertyType, "<not displayed>"))
                        return;
                }
                else
                {
                    if (!vh(prop.Name, prop.PropertyType, prop.GetValue(o, null)))
                        return;
                }
            }
        }

        /// <summary>
        /// Visits all public fields of the given object. Can be used in a generic way.
        /// e.g. Helpers.VisitObjectMembers(this, delegate(String prop, Type t, Object o){ Console.WriteLine(prop); return true; });
        /// </summary>
        /// <param name="o">The object whose fields are visited</param>
        /// <param name="vh">A handler that is called for each field</param>
        public static void VisitObjectMembers<T>(T o, VisitObjectPropertiesHandler vh)
        {
            // GetFields already returns only public fields, so the IsPublic test never skips one.
            FieldInfo[] members = typeof(T).GetFields();

            foreach (FieldInfo mem in members)
            {
                if (mem.IsPublic)
                    if (!vh(mem.Name, mem.FieldType, mem.GetValue(o)))
                        return;
            }
        }
    }
}
