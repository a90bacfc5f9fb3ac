/*
 * Appends one query parameter to a Uri by parsing its existing query into HttpUtility's
 * collection, adding the pair and re-encoding the whole query. A new Uri is returned and the input
 * is left unchanged.
 */
using System;
using System.Web;

namespace GarmeBex.Net
{
    public static class UriExtensions
    {
        public static Uri AddParameter(this Uri url, string paramName, string paramValue)
        {
            //http://stackoverflow.com/questions/1092299/append-a-querystring-param-to-an-existing-uri
            var ub = new UriBuilder(url);

            // decodes urlencoded pairs from uri.Query to HttpValueCollection
            var httpValueCollection = HttpUtility.ParseQueryString(ub.Query);

            httpValueCollection.Add(paramName, paramValue);

            ub.Query = httpValueCollection.ToString();

            return ub.Uri;
        }
    }
}
