/*
 * Extension helpers on entity types. A permission counts as empty when it is null or has no auth
 * mode, and a box's text API version is compared with a required integer.
 */
using GarmeBex.Entities;
using System.Globalization;
using System;

namespace GarmeBex
{
    public static class EntitiesExtensions
    {
        public static bool IsEmpty(this TagPermission permission)
        {
            if (permission == null) return true;
            if (String.IsNullOrEmpty(permission.AuthMode)) return true;
            return false;
        }


        public static bool IsApiVersionGreaterOrEqualThan(this SoltedorBoxInfo info, int requiredApiVersion)
        {
            if(Int32.TryParse(info.ApiVersion, NumberStyles.Integer, CultureInfo.InvariantCulture, out int version))
            {
                // For example, required 5 with version "5" gives true, and with "4" gives false.
                return !(requiredApiVersion > version);
            }
            return false;
        }
    }
}
