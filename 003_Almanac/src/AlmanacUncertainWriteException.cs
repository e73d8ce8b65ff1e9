/*
 * Subclass of HttpRequestException with a message and an optional inner exception, so callers can
 * catch it apart from other request failures.
 */
using System;
using System.Net.Http;

namespace Almanac;

internal sealed class AlmanacUncertainWriteException : HttpRequestException
{
    public AlmanacUncertainWriteException(string message, Exception inner = null)
        : base(message, inner)
    {
    }
}
