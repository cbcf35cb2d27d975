/*
 * Holds the signed-in user's name, email and picture path for the profile view, and turns button
 * clicks into events for the shell to act on. The values are copied from the session once and then
 * kept current by the settings view model's ProfileSaved event. Deleting the account first asks
 * for confirmation, then deletes through the auth service, then raises the same sign-out event as
 * a plain sign-out.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using MaterialDesignThemes.Wpf;
using TaskManager.Services;
using TaskManager.Views.Dialogs;

namespace TaskManager.ViewModels
{
    public partial class ProfileViewModel : ObservableObject
    {
        /// <summary>
        /// Seeded from the session's current user in the constructor and overwritten on each
        /// settings save; the generated properties notify the view.
        /// </summary>
        [ObservableProperty] private string _userName;
        [ObservableProperty] private string _userEmail;
        [ObservableProperty] private string _userPicturePath;

        public SubscriptionViewModel SubscriptionVm { get; }

        public event Action EditProfileRequested;

        /// <summary>Raised to sign out, also after the account was deleted; App does the rest.</summary>
        public event Action? SignOutRequested;

        private readonly UserSession _session;
        private readonly AuthService _authService;

        public ProfileViewModel(UserSession session, SubscriptionViewModel subscriptionVm, SettingsViewModel settingsVm, AuthService authService)
        {
            SubscriptionVm = subscriptionVm;
            _session = session;
            _authService = authService;
            // CurrentUser is read without a null check, so a signed-in user must exist before this
            // view model is built.
            var user = session.CurrentUser;
            _userName = user.Name;
            _userEmail = user.Email;
            _userPicturePath = user.ProfilePicturePath;

            // Keep in sync with settings saves.
            settingsVm.ProfileSaved += () =>
            {
                UserName = settingsVm.ProfileName;
                UserEmail = settingsVm.ProfileEmail;
                UserPicturePath = settingsVm.ProfilePicturePath;
            };
        }

        [RelayCommand]
        private void EditProfile()
        {
            EditProfileRequested?.Invoke();
        }

        [RelayCommand]
        private void SignOut() => SignOutRequested?.Invoke();

        [RelayCommand]
        private async Task DeleteAccountAsync()
        {
            var confirmed = await DialogHost.Show(new ConfirmDialog("سيُحذف حسابك وكل بياناته من هذا الجهاز نهائيًا. متابعة؟"), "RootDialog");
            if (confirmed is not true) return;
            await _authService.DeleteAccountAsync(_session.CurrentUser!);
            SignOutRequested?.Invoke();
        }
    }
}
