using System.Windows;
using Microsoft.Win32;
using TaskManager.Models;
using TaskManager.Services;

namespace TaskManager.Views;

/// <summary>
/// Sign-in before the app opens: with an account (server first, the local password offline), a new
/// account, or the server's password recovery by emailed code.
/// </summary>
public partial class SignInWindow : Window
{
    private readonly AuthService _auth;
    private readonly SavedLoginService _savedLogin;
    private User? _user;
    private string? _picturePath;

    public SignInWindow(AuthService auth, SavedLoginService savedLogin)
    {
        InitializeComponent();
        _auth = auth;
        _savedLogin = savedLogin;
        var saved = savedLogin.Load();
        EmailBox.Text = saved.Email ?? string.Empty;
        PasswordBox.Password = saved.Password ?? string.Empty;
        RememberBox.IsChecked = saved.Email != null;
    }

    /// <summary>Shows the window until a user signs in; null when it is closed first.</summary>
    public User? SignIn()
    {
        ShowDialog();
        return _user;
    }

    private async void Login_Click(object sender, RoutedEventArgs e)
    {
        var password = PasswordBox.Password;
        if (await RunAsync(() => _auth.LoginAsync(EmailBox.Text, password)) is not { } user) return;
        // A local-only account gets its server account now that the password is known.
        await _auth.EnsureMigratedAsync(user, password);
        if (RememberBox.IsChecked == true) _savedLogin.RememberCredentials(user.Email, password, user.Id);
        else _savedLogin.ClearAutoLogin();
        Finish(user);
    }

    private void PickPicture_Click(object sender, RoutedEventArgs e)
    {
        var dialog = new OpenFileDialog { Filter = "الصور|*.jpg;*.jpeg;*.png;*.webp" };
        if (dialog.ShowDialog() != true) return;
        _picturePath = dialog.FileName;
        PictureText.Text = System.IO.Path.GetFileName(_picturePath);
    }

    private async void Register_Click(object sender, RoutedEventArgs e)
    {
        var user = await RunAsync(() => _auth.RegisterAsync(NameBox.Text, RegisterEmailBox.Text, RegisterPasswordBox.Password, _picturePath));
        if (user != null) Finish(user);
    }

    private async void SendCode_Click(object sender, RoutedEventArgs e)
    {
        var email = RecoveryEmailBox.Text;
        StatusText.Text = !await _auth.HasServerAccountAsync(email)
            ? "لا يوجد حساب على الخادم بهذا البريد الإلكتروني؛ أدخل كلمة المرور الجديدة لحسابك على هذا الجهاز."
            : await _auth.RequestServerRecoveryAsync(email)
                ? "أُرسل رمز الاستعادة إلى بريدك الإلكتروني."
                : "تعذّر إرسال الرمز، تحقق من اتصالك بالإنترنت.";
    }

    private async void Reset_Click(object sender, RoutedEventArgs e)
    {
        var email = RecoveryEmailBox.Text;
        // Without a server account the password of the account on this device is set directly.
        if (!await _auth.HasServerAccountAsync(email))
        {
            if (await RunAsync(() => _auth.ResetPasswordAsync(email, NewPasswordBox.Password)) is { } local) Finish(local);
            return;
        }
        var token = await _auth.VerifyServerRecoveryAsync(email, CodeBox.Text.Trim());
        if (token == null)
        {
            StatusText.Text = "الرمز غير صحيح أو انتهت صلاحيته.";
            return;
        }
        var user = await RunAsync(() => _auth.CompleteServerRecoveryAsync(email, token, NewPasswordBox.Password));
        if (user != null) Finish(user);
    }

    /// <summary>Runs one account call with the window disabled; its error shows under the tabs.</summary>
    private async Task<User?> RunAsync(Func<Task<AuthResult>> call)
    {
        IsEnabled = false;
        StatusText.Text = string.Empty;
        try
        {
            var result = await call();
            if (!result.Success) StatusText.Text = result.ErrorMessage;
            return result.User;
        }
        catch (Exception ex)
        {
            StatusText.Text = ex.Message;
            return null;
        }
        finally
        {
            IsEnabled = true;
        }
    }

    private void Finish(User user)
    {
        _user = user;
        DialogResult = true;
    }
}
