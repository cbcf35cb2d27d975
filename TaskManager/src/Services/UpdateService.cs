/*
 * Checks a server for a newer installer, downloads it with progress, verifies its size and SHA-256
 * hash, and starts it silently. The flow is CheckAsync or CheckDetailedAsync, then DownloadAsync,
 * then LaunchInstaller, after which the app should close. CleanupOldDownloads clears the shared
 * temp folder on a later start. Launches are counted per version in a JSON file under application
 * data. Once a version has been launched twice, automatic checks stop offering it.
 */
using System;
using System.IO;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading.Tasks;

namespace TaskManager.Services
{
    /// <summary>
    /// The server sends JSON in snake_case, and these attributes map it. If UpdateAvailable is
    /// false or Sha256 is empty, CheckDetailedAsync treats the reply as no update.
    /// </summary>
    public class UpdateInfo
    {
        [JsonPropertyName("update_available")] public bool UpdateAvailable { get; set; }
        [JsonPropertyName("id")] public int Id { get; set; }
        [JsonPropertyName("version")] public string Version { get; set; } = string.Empty;
        [JsonPropertyName("notes")] public string? Notes { get; set; }
        [JsonPropertyName("sha256")] public string Sha256 { get; set; } = string.Empty;
        [JsonPropertyName("size")] public long Size { get; set; }
    }

    /// <summary>
    /// نتيجة فحص التحديث داخل التطبيق.
    /// Available: يوجد تحديث. UpToDate: لا تحديثات. Failed: تعذّر الاتصال (مهلة/شبكة/خادم).
    /// </summary>
    public enum UpdateCheckKind { Available, UpToDate, Failed }
    public record UpdateCheckResult(UpdateCheckKind Kind, UpdateInfo? Info);

    public class UpdateService
    {
        private const string DefaultBaseUrl = "https://updates.example/api/taskmanager-app";
        private static string BaseUrl => ServerAddress.Resolve(DefaultBaseUrl);

        public static string CurrentVersion
        {
            get
            {
                // Version(2, 3) has Build -1, so the clamp turns it into "2.3.0" rather than
                // "2.3.-1". An assembly with no version reports "1.0.0".
                var version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version ?? new Version(1, 0, 0);
                return $"{version.Major}.{version.Minor}.{Math.Max(version.Build, 0)}";
            }
        }

        /// <summary>
        /// عدد محاولات التثبيت لكل إصدار. بعد استنفادها يُوقف الفحص التلقائي لذلك الإصدار
        /// ويبقى تنزيل الملف يدوياً حلاً بديلاً.
        /// </summary>
        private const int MaxAttemptsPerVersion = 2;

        private static readonly string StatePath = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "TaskManager", "update-state.json");

        /// <summary>
        /// The shared client has no timeout, so each check sets its own limit through a
        /// cancellation token.
        /// </summary>
        private readonly HttpClient _http = new()
        {
            // المهلة تُضبط لكل نداء فحص على حدة، وليس على العميل
            Timeout = System.Threading.Timeout.InfiniteTimeSpan,
        };

        private class AttemptState
        {
            public string Version { get; set; } = string.Empty;
            public int Attempts { get; set; }
        }

        /// <summary>يحذف ملفات التحديثات المؤقتة القديمة بعد بدء تشغيل ناجح.</summary>
        public static void CleanupOldDownloads()
        {
            try
            {
                var dir = Path.Combine(Path.GetTempPath(), "TaskManagerUpdate");
                // Deletes the whole folder DownloadAsync writes into. A missing folder or a locked
                // file throws, and the error is ignored.
                Directory.Delete(dir, recursive: true);
            }
            catch { }
        }

        /// <summary>
        /// يفحص وجود تحديث للإصدار الحالي. يُرجع null عند تعذّر الاتصال.
        /// عند توفر تحديث وقد استُنفدت محاولات ذلك الإصدار يُرجع null أيضاً فيُوقف
        /// الدوران، والحل: تنزيل التحديث يدوياً من الموقع.
        /// </summary>
        public async Task<UpdateInfo?> CheckAsync(TimeSpan timeout)
            => (await CheckDetailedAsync(timeout, false)).Info;

        /// <summary>
        /// فحص تفصيلي يميّز بين "لا تحديث" و"تعذّر الاتصال". <paramref name="ignoreAttemptLimit"/>
        /// لفحص اليدوي: زر "بحث عن تحديثات" إجراء صريح فلا يُقَيَّد بمحاولات الإطلاق.
        /// </summary>
        public async Task<UpdateCheckResult> CheckDetailedAsync(TimeSpan timeout, bool ignoreAttemptLimit)
        {
            try
            {
                // One token bounds both the request and reading the body, so the timeout covers
                // the whole check.
                using var cts = new System.Threading.CancellationTokenSource(timeout);
                var url = $"{BaseUrl}/update?current={CurrentVersion}";
                using var request = new HttpRequestMessage(HttpMethod.Get, url);
                request.Headers.Accept.Add(new System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"));
                using var response = await _http.SendAsync(request, cts.Token);
                response.EnsureSuccessStatusCode();
                var json = await response.Content.ReadAsStringAsync(cts.Token);
                var info = JsonSerializer.Deserialize<UpdateInfo>(json);
                if (info is null || !info.UpdateAvailable || string.IsNullOrEmpty(info.Sha256))
                    return new UpdateCheckResult(UpdateCheckKind.UpToDate, null);
                // Exhausted attempts are reported as UpToDate, not Failed, so automatic callers
                // stop quietly. The manual check passes true to skip this limit.
                if (!ignoreAttemptLimit && !AttemptsLeft(info.Version))
                    return new UpdateCheckResult(UpdateCheckKind.UpToDate, null);
                return new UpdateCheckResult(UpdateCheckKind.Available, info);
            }
            catch
            {
                // Any exception ends here, including a timeout, a network error, a non-success
                // status or malformed JSON.
                return new UpdateCheckResult(UpdateCheckKind.Failed, null);
            }
        }

        /// <summary>ينزّل ملف التثبيت ويتحقق من بصمته. يُرجع مسار الملف.</summary>
        public async Task<string> DownloadAsync(UpdateInfo info, IProgress<double> progress)
        {
            var dir = Path.Combine(Path.GetTempPath(), "TaskManagerUpdate");
            Directory.CreateDirectory(dir);
            // The file name carries the version, and File.Create overwrites an earlier download of
            // the same version.
            var path = Path.Combine(dir, $"TaskManagerSetup-{info.Version}.exe");

            using var response = await _http.GetAsync($"{BaseUrl}/update/download/{info.Id}", HttpCompletionOption.ResponseHeadersRead);
            response.EnsureSuccessStatusCode();
            // A missing Content-Length falls back to the server's size. Example: total 163840 with
            // 81920 bytes read reports 0.5. If both are 0, no progress is reported.
            var total = response.Content.Headers.ContentLength ?? info.Size;
            await using (var source = await response.Content.ReadAsStreamAsync())
            await using (var target = File.Create(path))
            {
                var buffer = new byte[81920];
                long read = 0;
                int n;
                while ((n = await source.ReadAsync(buffer)) > 0)
                {
                    await target.WriteAsync(buffer.AsMemory(0, n));
                    read += n;
                    if (total > 0) progress.Report((double)read / total);
                }
            }

            // التحقق من السلامة قبل التشغيل
            var fileInfo = new FileInfo(path);
            if (info.Size > 0 && fileInfo.Length != info.Size)
                throw new InvalidDataException("حجم الملف المحمّل لا يطابق المتوقع.");
            await using (var check = File.OpenRead(path))
            {
                var hash = await SHA256.HashDataAsync(check);
                // Convert.ToHexString returns uppercase, so the comparison ignores case. A
                // mismatch deletes the file before throwing.
                if (!Convert.ToHexString(hash).Equals(info.Sha256, StringComparison.OrdinalIgnoreCase))
                {
                    File.Delete(path);
                    throw new InvalidDataException("بصمة الملف المحمّل لا تطابق بصمة الخادم.");
                }
            }

            return path;
        }

        /// <summary>يشغّل الملف (مثبّت Inno Setup صامت) وينبغي إغلاق التطبيق بعده.</summary>
        public void LaunchInstaller(string installerPath, string version)
        {
            // Recording before the start means each launch counts even if the installer fails.
            // After two launches of "2.1.0", automatic checks stop offering it.
            RecordAttempt(version); // تُسجَّل قبل التشغيل لمنع دوران التحديث
            var psi = new System.Diagnostics.ProcessStartInfo
            {
                FileName = installerPath,
                Arguments = "/VERYSILENT /SUPPRESSMSGBOXES /NORESTART /CLOSEAPPLICATIONS",
                UseShellExecute = true,
            };
            System.Diagnostics.Process.Start(psi);
        }

        private bool AttemptsLeft(string version)
        {
            try
            {
                // A missing or unreadable state file counts as attempts left. Stored {2.1.0, 2}
                // blocks "2.1.0" but allows "2.2.0".
                if (!File.Exists(StatePath)) return true;
                var state = JsonSerializer.Deserialize<AttemptState>(File.ReadAllText(StatePath));
                return state is null || state.Version != version || state.Attempts < MaxAttemptsPerVersion;
            }
            catch { return true; }
        }

        private void RecordAttempt(string version)
        {
            try
            {
                var state = new AttemptState { Version = version };
                if (File.Exists(StatePath))
                {
                    var existing = JsonSerializer.Deserialize<AttemptState>(File.ReadAllText(StatePath));
                    // The counter continues only for the same version. Stored {2.1.0, 1} becomes
                    // {2.1.0, 2}, while recording "2.2.0" starts over at {2.2.0, 1}.
                    if (existing is not null && existing.Version == version) state = existing;
                }
                state.Attempts++;
                Directory.CreateDirectory(Path.GetDirectoryName(StatePath)!);
                File.WriteAllText(StatePath, JsonSerializer.Serialize(state));
            }
            catch { }
        }
    }
}
