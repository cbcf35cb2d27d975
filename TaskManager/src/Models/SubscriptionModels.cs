using System.Text.Json.Serialization;

namespace TaskManager.Models;

/// <summary>The server's answer to POST subscription/status.</summary>
public class SubscriptionStatus
{
    [JsonPropertyName("active")]
    public bool Active { get; set; }

    [JsonPropertyName("is_frozen")]
    public bool IsFrozen { get; set; }

    [JsonPropertyName("plan_id")]
    public string? PlanId { get; set; }

    /// <summary>"trial", "active" or "expired"; only "expired" locks the app.</summary>
    [JsonPropertyName("state")]
    public string? State { get; set; }

    [JsonPropertyName("expires_at")]
    public DateTime? ExpiresAt { get; set; }

    [JsonPropertyName("trial_days_left")]
    public int TrialDaysLeft { get; set; }

    [JsonPropertyName("latest_proof")]
    public ProofInfo? LatestProof { get; set; }
}

/// <summary>The last payment proof sent: "pending", "approved" or "rejected".</summary>
public class ProofInfo
{
    [JsonPropertyName("status")]
    public string? Status { get; set; }

    [JsonPropertyName("admin_note")]
    public string? AdminNote { get; set; }
}

public class PlansResponse
{
    [JsonPropertyName("plans")]
    public List<SubscriptionPlan> Plans { get; set; } = new();

    [JsonPropertyName("payment_methods")]
    public List<PaymentMethod> PaymentMethods { get; set; } = new();

    [JsonPropertyName("activation_note")]
    public ActivationNote? ActivationNote { get; set; }
}

public class SubscriptionPlan
{
    [JsonPropertyName("id")]
    public string Id { get; set; } = string.Empty;

    [JsonPropertyName("name")]
    public string Name { get; set; } = string.Empty;

    [JsonPropertyName("price")]
    public string Price { get; set; } = string.Empty;
}

/// <summary>Where to pay, with the value (account or phone number) the user copies.</summary>
public class PaymentMethod
{
    [JsonPropertyName("name")]
    public string Name { get; set; } = string.Empty;

    [JsonPropertyName("value")]
    public string Value { get; set; } = string.Empty;
}

public class ActivationNote
{
    [JsonPropertyName("body")]
    public string? Body { get; set; }
}

/// <summary>The two paid tiers, as shown in the badge next to the user's name.</summary>
public static class PlanTiers
{
    public const string Standard = "standard";
    public const string Professional = "professional";

    /// <summary>The tier of a plan id such as "professional-yearly"; null when there is no plan.</summary>
    public static string? For(string? planId)
    {
        if (string.IsNullOrWhiteSpace(planId)) return null;
        return planId.Contains("pro", StringComparison.OrdinalIgnoreCase) ? Professional : Standard;
    }

    public static string ColorFor(string? planBadge) => planBadge switch
    {
        Professional => "#D97706",
        Standard => "#2563EB",
        _ => "Transparent"
    };
}

public enum LicenseVerdictKind { Valid, Unverified, Expired }

public class LicenseVerdict
{
    public LicenseVerdictKind Kind { get; }

    public LicenseVerdict(LicenseVerdictKind kind) => Kind = kind;

    public bool IsLocked => Kind != LicenseVerdictKind.Valid;

    public string? Message => Kind switch
    {
        LicenseVerdictKind.Expired => "انتهت التجربة المجانية ولا يوجد اشتراك فعّال. جدّد اشتراكك لمتابعة استخدام البرنامج.",
        LicenseVerdictKind.Unverified => "تعذّر التحقق من اشتراكك. اتصل بالإنترنت ليتم التحقق.",
        _ => null
    };
}
