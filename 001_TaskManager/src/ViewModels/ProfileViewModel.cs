using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using TaskManager.Services;

namespace TaskManager.ViewModels
{
    public partial class ProfileViewModel : ObservableObject
    {
        [ObservableProperty] private string _userName;
        [ObservableProperty] private string _userEmail;
        [ObservableProperty] private string _userPicturePath;

        public SubscriptionViewModel SubscriptionVm { get; }

        public event Action EditProfileRequested;

        public ProfileViewModel(UserSession session, SubscriptionViewModel subscriptionVm, SettingsViewModel settingsVm)
        {
            SubscriptionVm = subscriptionVm;
            // session.CurrentUser must be set before this view model is built; a null user throws
            // here.
            var user = session.CurrentUser;
            // Backing fields are set directly, so construction raises no change notifications.
            _userName = user.Name;
            _userEmail = user.Email;
            _userPicturePath = user.ProfilePicturePath;

            // Keep in sync with settings saves.
            settingsVm.ProfileSaved += () =>
            {
                // Setting through the generated properties raises change notifications, so the
                // card shows saved profile edits without a reload.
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
    }
}
