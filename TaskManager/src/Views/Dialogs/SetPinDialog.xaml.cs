/*
 * Collects an eight-character PIN entered twice. Each entry is held in a masked PasswordBox paired
 * with a plain TextBox so the user can reveal it. Change handlers mirror every edit between the
 * two controls of a pair, and the eye buttons swap which control is shown. Save checks the length
 * and the match, stores Pin, and closes the "RootDialog" host with true so the caller can read
 * Pin. Cancel closes the same host with false.
 */
using System.Windows;
using System.Windows.Controls;
using MaterialDesignThemes.Wpf; // ✅ يمكن استخدام DialogHost مباشرة
using System.Text.RegularExpressions;
using TaskManager.Services;

namespace TaskManager.Views.Dialogs
{
    public partial class SetPinDialog : UserControl
    {
        /// <summary>
        /// Guards the PIN pair against re-entry: writing PinBoxPlain.Text raises TextChanged, which
        /// would write Password and raise PasswordChanged again without this flag. The confirm pair
        /// has its own flag, so the two pairs never block each other.
        /// </summary>
        private bool _isSyncingPin = false;
        private bool _isSyncingConfirm = false;

        public SetPinDialog()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Stays null until Save passes both checks, and is set before the dialog closes so the
        /// caller can read it once the close result arrives.
        /// </summary>
        public string Pin { get; private set; }

        /// <summary>
        /// Rejects each typed character unless it is a single digit, because setting Handled stops
        /// the text from reaching the box.
        /// </summary>
        private void Digits_PreviewTextInput(object sender, System.Windows.Input.TextCompositionEventArgs e)
        {
            // فقط أرقام
            e.Handled = !Regex.IsMatch(e.Text, @"^[0-9]$");
        }

        private void PinBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            if (_isSyncingPin) return;
            _isSyncingPin = true;
            PinBoxPlain.Text = PinBox.Password;
            _isSyncingPin = false;
        }

        private void PinBoxPlain_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (_isSyncingPin) return;
            _isSyncingPin = true;
            PinBox.Password = PinBoxPlain.Text;
            _isSyncingPin = false;
        }

        private void ConfirmBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            if (_isSyncingConfirm) return;
            _isSyncingConfirm = true;
            ConfirmBoxPlain.Text = ConfirmBox.Password;
            _isSyncingConfirm = false;
        }

        private void ConfirmBoxPlain_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (_isSyncingConfirm) return;
            _isSyncingConfirm = true;
            ConfirmBox.Password = ConfirmBoxPlain.Text;
            _isSyncingConfirm = false;
        }

        private void TogglePinVisibility_Click(object sender, RoutedEventArgs e)
        {
            // True when the plain box is currently shown, so this click hides it and returns to
            // the masked box. Focus then moves to whichever box becomes visible.
            var show = PinBoxPlain.Visibility == Visibility.Visible;

            PinBox.Visibility = show ? Visibility.Visible : Visibility.Collapsed;
            PinBoxPlain.Visibility = show ? Visibility.Collapsed : Visibility.Visible;

            // تغيير الأيقونة
            PinToggleIcon.Kind = show ? MaterialDesignThemes.Wpf.PackIconKind.EyeOff : MaterialDesignThemes.Wpf.PackIconKind.Eye;

            // نقل التركيز
            if (show) PinBox.Focus();
            else PinBoxPlain.Focus();
        }

        private void ToggleConfirmVisibility_Click(object sender, RoutedEventArgs e)
        {
            var show = ConfirmBoxPlain.Visibility == Visibility.Visible;

            ConfirmBox.Visibility = show ? Visibility.Visible : Visibility.Collapsed;
            ConfirmBoxPlain.Visibility = show ? Visibility.Collapsed : Visibility.Visible;

            ConfirmToggleIcon.Kind = show ? MaterialDesignThemes.Wpf.PackIconKind.EyeOff : MaterialDesignThemes.Wpf.PackIconKind.Eye;

            if (show) ConfirmBox.Focus();
            else ConfirmBoxPlain.Focus();
        }

        private void Save_Click(object sender, RoutedEventArgs e)
        {
            // Length is checked before the match, so a seven-character PIN reports the length
            // error even if the two entries also differ.
            if (PinBox.Password.Length != 8)
            {
                ShowError("الرمز يجب أن يكون 8 أرقام");
                return;
            }
            if (PinBox.Password != ConfirmBox.Password)
            {
                ShowError("الرمزان غير متطابقين");
                return;
            }

            Pin = PinBox.Password;
            // The true result tells the caller to read Pin; Cancel sends false for the same host.
            DialogHost.Close("RootDialog", true); // ✅ إغلاق الـ Dialog مباشرة
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            DialogHost.Close("RootDialog", false); // ✅ إغلاق الـ Dialog مباشرة
        }

        /// <summary>
        /// Only the message text changes between calls, so a later error replaces the earlier one
        /// in place.
        /// </summary>
        private void ShowError(string message)
        {
            ErrorText.Text = message;
            ErrorText.Visibility = Visibility.Visible;
        }
    }
}
