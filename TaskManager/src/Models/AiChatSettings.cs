namespace TaskManager.Models
{
    public class AiChatSettings
    {
        /// <summary>
        /// Default model used when no other is chosen.
        /// </summary>
        public string Model { get; set; } = "openrouter/free";

        /// <summary>
        /// When enabled, actions the AI runs must be approved by the user
        /// before they take effect. Default is on.
        /// </summary>
        public bool RequireConfirmation { get; set; } = true;
    }
}
