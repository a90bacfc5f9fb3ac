using GarmeBex;
using GarmeBex.Entities;
using System;
using System.Collections.Generic;

namespace DrareRio.Model
{
    /// <summary>
    /// User model for app configuration data architecture.
    /// </summary>
    public class UserModel
    {
        static UserModel()
        {
        }

        private static readonly UserModel instance = new UserModel();

        public static UserModel Instance
        {
            get { return instance; }
        }

        private UserModel()
        {
        }

        #region Public properties
        /// <summary>
        /// Null until BuildUserList first runs.
        /// </summary>
        public List<User> UserList { get; private set; }

        #endregion

        #region Public methods
        /// <summary>
        /// Replaces UserList with a new list, so references taken earlier keep the old contents.
        /// The items are the same User objects that were passed in. A null list throws in the
        /// foreach.
        /// </summary>
        public void BuildUserList(IEnumerable<User> list)
        {
            // On clean la liste au début de chaque refresh
            this.UserList = new List<User>();

            // On re-build les instances pour chaque device
            // et on les rajoute définitivement à la liste.
            foreach (User sdk_user in list)
            {
                this.UserList.Add(sdk_user);
            }

            // Enfin on notifie à toute l'App
            OnUpdateUserList?.Invoke(this, new EventArgs());
        }

        public event EventHandler OnUpdateUserList;
        #endregion
    }
}
