/*
 * Plain settings object holding the SMTP host, port, login and sender name. Only Host, Port and
 * FromName start with non-empty defaults.
 */
using System.Net.Mail;

namespace TaskManager.Models;

/// <summary>
/// Stored SMTP configuration.
/// </summary>
public class EmailSettings
{
    public string Host { get; set; } = "smtp.gmail.com";
    public int Port { get; set; } = 587;
    public string Username { get; set; } = string.Empty;
    public string AppPassword { get; set; } = string.Empty;
    public string FromName { get; set; } = "TaskManager";
}
