/*
 * Strips surrounding double quotes from a multipart boundary parameter. A value of only one
 * character, such as a lone quote, is left unchanged.
 */
using System.Net.Http;
using System.Net.Http.Headers;

namespace TaskManager.Services;

public static class HttpMultipartFix
{
    public static void UnquoteBoundary(HttpContent content)
    {
        var param = content.Headers.ContentType?.Parameters
            .FirstOrDefault(p => p.Name == "boundary");
        var value = param?.Value;
        if (value != null && value.Length > 1 && value.StartsWith('"') && value.EndsWith('"'))
        {
            param!.Value = value.Trim('"');
        }
    }
}
