/*
 * Keeps the user list received from the bridge; BuildUserList empties it, copies in the new users
 * and raises OnUpdateUserList.
 */
using System;
using System.Collections.Generic;
using GarmeBex;
using GarmeBex.Entities;

namespace DrareRio.Model {
  public class UserModel {
    public event EventHandler OnUpdateUserList;
    private static UserModel _instance;
    public List<User> UserList { get; private set; }

    public UserModel() {
      UserList = new List<User>();
    }

    public static UserModel Instance => _instance ??= new UserModel();

    public void BuildUserList(IEnumerable<User> list) {
      // The list is cleared even on null input, so a null result leaves it empty.
      UserList.Clear();
      if (list != null) {
        UserList.AddRange(list);
      }

      if (OnUpdateUserList != null) {
        OnUpdateUserList.Invoke(this, EventArgs.Empty);
      }
    }
  }
}
