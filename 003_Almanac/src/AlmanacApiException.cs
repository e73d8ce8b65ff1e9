using System;

namespace Almanac;

/// <summary>
/// Code carries the server error code. Uncertain marks a write whose outcome is unknown.
/// </summary>
class AlmanacApiException : InvalidOperationException
{
    public AlmanacApiException(
        string code,
        string message,
        bool uncertain = false)
        : base(message)
    {
        Code = code;
        Uncertain = uncertain;
    }

    public string Code { get; }

    public bool Uncertain { get; }
}
