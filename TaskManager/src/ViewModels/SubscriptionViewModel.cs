using System.Collections.ObjectModel;
using System.IO;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using Microsoft.Win32;
using TaskManager.Models;
using TaskManager.Services;

namespace TaskManager.ViewModels;

/// <summary>
/// منطق شاشة تجديد الاشتراك: عرض الباقات وطرق الدفع، التحقق من الحالة الحالية، وإرسال
/// صورة الوصل كدليل سداد (تتفعّل تلقائيًا بعد موافقة الإدارة).
/// </summary>
public partial class SubscriptionViewModel : ObservableObject
{
    private readonly SubscriptionService _service;
    private readonly LicenseCache _licenseCache;
    private readonly UserSession _session;
    private readonly System.Windows.Threading.DispatcherTimer _pendingPollTimer;
    private readonly System.Windows.Threading.DispatcherTimer _licenseTimer;

    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(CanSubmit))]
    private SubscriptionPlan? selectedPlan;

    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(ReceiptFileName))]
    [NotifyPropertyChangedFor(nameof(CanSubmit))]
    private string? receiptPath;

    [ObservableProperty] private string statusText = "جارٍ التحميل...";
    [ObservableProperty] private bool hasActiveSubscription;

    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(HasPendingProof))]
    [NotifyPropertyChangedFor(nameof(CanSubmit))]
    private string? pendingText;

    [ObservableProperty] private string? rejectedText;
    [ObservableProperty] private string? errorMessage;

    /// <summary>ملاحظة تفعيل ثابتة (مكان التطبيق، من يتواصل) — null إن لم تُضبط بعد.</summary>
    [ObservableProperty] private ActivationNote? activationNote;

    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(CanSubmit))]
    private bool isBusy;

    /// <summary>باقة العميل النشطة فعليًا (standard/professional) — تظهر كشارة إلى جانب
    /// اسمه في العنوان العلوي للنافذة الرئيسية. null عند غياب اشتراك نشط أو عند تجميد
    /// الاشتراك.</summary>
    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(PlanBadgeColor))]
    private string? planBadge;

    /// <summary>
    /// true بعد انتهاء التجربة المجانية بدون اشتراك فعّال.
    /// </summary>
    [ObservableProperty] private bool isLocked;

    /// <summary>رسالة تشرح سبب القفل (تجربة منتهية) — تظهر تحت شريط الحالة.</summary>
    [ObservableProperty] private string? lockReason;

    public string PlanBadgeColor => PlanTiers.ColorFor(PlanBadge);

    public ObservableCollection<SubscriptionPlan> Plans { get; } = new();
    public ObservableCollection<PaymentMethod> PaymentMethods { get; } = new();

    public string? ReceiptFileName => ReceiptPath is null ? null : Path.GetFileName(ReceiptPath);
    public bool HasPendingProof => PendingText is not null;

    /// <summary>يُفعّل زر الإرسال عند اختيار باقة وإرفاق صورة وصل وعدم وجود طلب معلق.</summary>
    public bool CanSubmit => !IsBusy && !HasPendingProof && SelectedPlan is not null && ReceiptPath is not null;

    public SubscriptionViewModel(SubscriptionService service, LicenseCache licenseCache, UserSession session)
    {
        _service = service;
        _licenseCache = licenseCache;
        _session = session;

        // تحديث خلفي كل 10 دقائق طوال عمر شاشة الاشتراك المفتوحة، حتى لا تبقى حالة
        // "القفل/التجربة" قديمة إن انتهى الاشتراك أو أُوقف في هذه الأثناء.
        _licenseTimer = new System.Windows.Threading.DispatcherTimer { Interval = TimeSpan.FromMinutes(10) };
        // RefreshSilentlyAsync catches every failure, so nothing escapes this async tick handler.
        _licenseTimer.Tick += async (_, _) => await RefreshSilentlyAsync();
        _licenseTimer.Start();

        // تحديث خفيف طالما هناك وصل قيد المراجعة: يلتقط الموافقة/الرفض خلال ثوانٍ قليلة ويُحدّث
        // الشارة عند التفعيل، بدون إعادة تشغيل البرنامج.
        _pendingPollTimer = new System.Windows.Threading.DispatcherTimer
        {
            Interval = TimeSpan.FromSeconds(30),
        };
        _pendingPollTimer.Tick += async (_, _) =>
        {
            // Skips the tick unless a receipt is pending, and while LoadAsync or a submit holds
            // IsBusy, so two status refreshes never overlap.
            if (!HasPendingProof || IsBusy) return;
            // A failed poll only waits for the next 30-second tick. It does not fall back to the
            // offline verdict, so the last server state stays on screen.
            try { await RefreshStatusAsync(); } catch { /* يُعاد في الدورة القادمة */ }
        };
        _pendingPollTimer.Start();
    }

    /// <summary>
    /// تحقق صامت من الخادم يُحدّث <see cref="IsLocked"/>. عند الفشل (انقطاع الاتصال) يُعتمد
    /// على حكم الترخيص المحفوظ محليًا بلا رسالة خطأ في الواجهة.
    /// </summary>
    public async Task RefreshSilentlyAsync()
    {
        try { await RefreshStatusAsync(); }
        catch { ApplyOfflineVerdict(); }
    }

    private void ApplyOfflineVerdict()
    {
        var user = _session.CurrentUser;
        // With no signed-in user, the lock state is left unchanged.
        if (user is null) return;
        var verdict = _licenseCache.Evaluate(user.Email);
        IsLocked = verdict.IsLocked;
        LockReason = verdict.Message;
        // A lock clears the badge. When not locked, the badge from the last server refresh is
        // kept.
        if (verdict.IsLocked) PlanBadge = null;
    }

    /// <summary>يحمّل الباقات وطرق الدفع والحالة الحالية للعميل.</summary>
    public async Task LoadAsync()
    {
        IsBusy = true;
        ErrorMessage = null;
        try
        {
            var response = await _service.GetPlansAsync();
            Plans.Clear();
            foreach (var plan in response.Plans) Plans.Add(plan);
            // An existing selection is kept. Otherwise the first plan is chosen, or null when the
            // server returns none.
            SelectedPlan ??= Plans.FirstOrDefault();

            PaymentMethods.Clear();
            foreach (var method in response.PaymentMethods) PaymentMethods.Add(method);

            // A missing or empty body hides the note entirely.
            ActivationNote = string.IsNullOrEmpty(response.ActivationNote?.Body)
                ? null : response.ActivationNote;

            // This runs inside the same try, so a status failure also ends in the offline verdict
            // even when the plans loaded.
            await RefreshStatusAsync();
        }
        catch (Exception ex)
        {
            StatusText = "تعذّر الاتصال بخادم الاشتراكات.";
            ApplyOfflineVerdict();
            ErrorMessage = "تعذّر الاتصال بالخادم، تأكد من اتصالك بالإنترنت ثم أعد فتح الصفحة. ("
                           + ex.Message + ")";
        }
        finally
        {
            IsBusy = false;
        }
    }

    /// <summary>
    /// يحدّث الحالة من الخادم (باقة نشطة أو تجربة مجانية) وآخر وصل مُرسل (قيد المراجعة أو
    /// مرفوض). يُستدعى بعد الجلب الأول وبعد كل إرسال ناجح وكل دورة فحص دوري أثناء وصل قيد
    /// المراجعة — يرمي استثناءً عند فشل الاتصال ويتولى المستدعي معالجته.
    /// </summary>
    private async Task RefreshStatusAsync()
    {
        var user = _session.CurrentUser!;
        var status = await _service.GetStatusAsync(user.Email, user.Name);
        HasActiveSubscription = status.Active;
        // المجمّد تُخفى شارته لئلا توحي بأن المزايا مستمرة.
        PlanBadge = status.Active && !status.IsFrozen ? PlanTiers.For(status.PlanId) : null;
        // Only the "expired" state locks. Any other state, including an unknown one, unlocks.
        IsLocked = status.State == "expired";
        LockReason = IsLocked
            ? new LicenseVerdict(LicenseVerdictKind.Expired).Message : null;
        // Both texts are cleared before the switch. A proof that is neither pending nor rejected
        // then shows nothing, and clearing PendingText re-enables submitting.
        PendingText = null;
        RejectedText = null;

        // An active status without ExpiresAt falls through to the state checks below.
        if (status.Active && status.ExpiresAt is { } expires)
        {
            var plan = PlanTiers.For(status.PlanId);
            StatusText = $"اشتراكك الحالي: {plan} — ينتهي في {expires.ToLocalTime():yyyy/MM/dd}";
        }
        else if (status.State == "trial")
        {
            // The singular word is used only for exactly 1 day. Any other count, including 0, gets
            // the plural.
            StatusText = $"تجربة مجانية — متبقي {status.TrialDaysLeft} {(status.TrialDaysLeft == 1 ? "يوم" : "أيام")}.";
        }
        else if (status.State == "expired")
        {
            StatusText = "انتهت التجربة المجانية ولا يوجد اشتراك فعّال حاليًا.";
        }
        else
        {
            StatusText = "لا يوجد اشتراك فعّال حاليًا.";
        }

        var latest = status.LatestProof;
        // A null proof or any other status, such as approved, adds no proof text.
        switch (latest?.Status)
        {
            case "pending":
                PendingText = "وصل قيد المراجعة، سيتم تفعيل اشتراكك فور الموافقة عليه.";
                break;
            case "rejected":
                RejectedText = string.IsNullOrWhiteSpace(latest.AdminNote)
                    ? "تم رفض طلب السداد الأخير. يمكنك إرسال وصل جديد."
                    : $"تم رفض طلب السداد الأخير: {latest.AdminNote}";
                break;
        }
    }

    [RelayCommand]
    private void SelectPlan(SubscriptionPlan plan) => SelectedPlan = plan;

    /// <summary>يفتح نافذة اختيار الوصل (صورة بحد أقصى 10 ميجابايت).</summary>
    [RelayCommand]
    private void PickReceipt()
    {
        var dialog = new OpenFileDialog
        {
            Title = "اختر صورة وصل السداد",
            Filter = "الصور|*.jpg;*.jpeg;*.png;*.webp",
        };
        if (dialog.ShowDialog() != true) return;

        var info = new FileInfo(dialog.FileName);
        // The limit is 10 × 1024 × 1024 = 10,485,760 bytes. A larger file is refused and the
        // previously chosen receipt stays.
        if (info.Length > 10L * 1024 * 1024)
        {
            ErrorMessage = "حجم الصورة أكبر من 10 ميجابايت.";
            return;
        }
        ErrorMessage = null;
        ReceiptPath = dialog.FileName;
    }

    [RelayCommand]
    private void CopyValue(string? value)
    {
        if (string.IsNullOrEmpty(value)) return;
        // The clipboard can throw while another process holds it.
        try { System.Windows.Clipboard.SetText(value); }
        catch { /* الحافظة قد تكون مشغولة مؤقتًا — يُتجاهل */ }
    }

    [RelayCommand]
    private async Task SubmitProofAsync()
    {
        // These checks repeat CanSubmit so the command does nothing if invoked while disabled.
        if (!CanSubmit || SelectedPlan is null || ReceiptPath is null) return;

        IsBusy = true;
        ErrorMessage = null;
        try
        {
            var user = _session.CurrentUser!;
            var failure = await _service.SubmitProofAsync(
                user.Email, user.Name, SelectedPlan.Id, ReceiptPath);
            // A rejection from the service comes back as text rather than an exception. The
            // receipt is kept so the user can resubmit.
            if (failure is not null)
            {
                ErrorMessage = failure;
                return;
            }

            ReceiptPath = null;
            // After a successful send this should report the proof as pending, which disables the
            // submit button.
            await RefreshStatusAsync();
        }
        catch (Exception ex)
        {
            ErrorMessage = $"تعذّر إرسال الوصل: {ex.Message}";
        }
        finally
        {
            IsBusy = false;
        }
    }
}
