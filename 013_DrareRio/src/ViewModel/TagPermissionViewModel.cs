/*
 * Read-only display wrapper over a TagPermission. Each property recomputes from Permission on
 * every read: TagId becomes a base-16 string, and AuthMode and AccessRight are looked up in the
 * GarmeBex.Tools Modes and Roles tables.
 */
using GarmeBex.Entities;
using System;

namespace DrareRio.ViewModel
{
    public class TagPermissionViewModel 
    {
        public TagPermission Permission { get; }

        /// <summary>
        /// Every property dereferences Permission, so a null Permission throws on the first read.
        /// </summary>
        public int Id => Permission.Id;

        public string TagId => GarmeBex.Tools.Base16.Encode(Permission.TagId);
        public DateTime From => Permission.From;

        public DateTime To => Permission.To;

        public int WeekId => Permission.WeekId;

        public string AuthMode => GarmeBex.Tools.AuthMode.Modes[Permission.AuthMode];

        public string Role => GarmeBex.Tools.AccessRights.Roles[Permission.AccessRight];

        public string ToolTip => "Ouvrir le panneau d'édition";
    }
}
