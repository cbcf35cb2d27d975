using System;
using TaskManager.Models;

namespace TaskManager.Services
{
    public class UserSession
    {
        /// <summary>
        /// Null means signed out. It is set only by SignIn and SignOut, so every change raises
        /// UserChanged.
        /// </summary>
        public User? CurrentUser { get; private set; }

        /// <summary>Raised when the signed-in user changes (a different user, or sign-out).</summary>
        public event Action? UserChanged;

        /// <summary>Raised when the signed-in user's own profile (e.g. job title) is edited.</summary>
        public event Action? ProfileUpdated;

        public void NotifyProfileUpdated() => ProfileUpdated?.Invoke();

        /// <summary>
        /// SignIn always raises UserChanged, even when the same user signs in again, so subscribers
        /// react on every call.
        /// </summary>
        public void SignIn(User user)
        {
            CurrentUser = user;
            UserChanged?.Invoke();
        }

        public void SignOut()
        {
            CurrentUser = null;
            UserChanged?.Invoke();
        }

        /// <summary>Id of the signed-in user; throws if no one is signed in.</summary>
        public int RequireUserId() => (CurrentUser ?? throw new InvalidOperationException("No user is signed in.")).Id;
    }
}
