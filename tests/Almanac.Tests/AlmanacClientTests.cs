/*
 * Tests how AlmanacContract checks the host's answers. Each test builds one answer envelope, often
 * a good one with a single field broken, and hands it to ParseEnvelope and then Result. The tests
 * check whether an AlmanacContractException is thrown, which message it carries and whether
 * Uncertain is set. They also cover version flags in a profile and which error codes count as
 * unsupported.
 */
using Newtonsoft.Json.Linq;
using Xunit;

namespace Almanac.Tests;

/// <summary>AlmanacContract's checks on the host's answers.</summary>
public class AlmanacClientTests
{
    /// <summary>
    /// Every answer is checked against this fixed id, so a different id in an answer counts as a
    /// fault.
    /// </summary>
    private static readonly Guid Message = Guid.Parse("6b1f5a8e-0c47-4a8e-9a53-3f0d7c1e2b44");

    /// <summary>
    /// With its defaults this builds a valid completed answer for almanac.schools with an empty
    /// items list. Each parameter replaces one part so that a case can break just that part. The
    /// extra text is inserted raw, which lets a case add repeated keys or malformed data.
    /// </summary>
    private static string Answer(string status = "completed", string? id = null, string operation = "almanac.schools", string extra = "\"data\":{\"items\":[]}") =>
        "{\"schemaVersion\":1,\"messageId\":\"" + (id ?? Message.ToString()) + "\",\"operation\":\"" + operation +
        "\",\"sentAtUtc\":\"2025-01-01T10:00:00Z\",\"status\":\"" + status + "\"," + extra + "}";

    [Theory]
    [InlineData("another message")]
    [InlineData("another operation")]
    [InlineData("data not an object")]
    [InlineData("duplicate key")]
    [InlineData("failed without code")]
    [InlineData("not json")]
    [InlineData("schema 2")]
    public void ABadAnswerIsAContractFailureCarryingTheWritesUncertainty(string fault)
    {
        // Each case differs from a good answer in one way. The default arm covers "schema 2" by
        // editing the version inside the serialized text.
        var text = fault switch
        {
            "another message" => Answer(id: Guid.NewGuid().ToString()),
            "another operation" => Answer(operation: "almanac.access"),
            "data not an object" => Answer(extra: "\"data\":[]"),
            "duplicate key" => Answer(extra: "\"data\":{},\"data\":{\"items\":[]}"),
            "failed without code" => Answer("failed", extra: "\"error\":{\"message\":\"x\"}"),
            "not json" => "<html>502</html>",
            _ => Answer().Replace("\"schemaVersion\":1", "\"schemaVersion\":2")
        };
        // The throw may come from ParseEnvelope or from Result. Either way the test requires the
        // same exception, so every kind of bad answer reaches the caller as one Incompatible
        // message.
        var error = Assert.Throws<AlmanacContractException>(() => AlmanacContract.Result(AlmanacContract.ParseEnvelope(text, Message, "almanac.schools", true, true), true));
        Assert.True(error.Uncertain);
        Assert.Equal(AlmanacContract.Incompatible, error.Message);
    }

    [Fact]
    public void TheRootyHostAnswersWithItsOwnEnvelope()
    {
        // The Rooty form names its fields contractVersion, requestId and capability, and has no
        // sentAtUtc.
        var text = "{\"contractVersion\":1,\"requestId\":\"" + Message + "\",\"capability\":\"almanac.rooty\",\"status\":\"completed\",\"data\":{\"available\":true}}";
        var envelope = AlmanacContract.ParseEnvelope(text, Message, "almanac.rooty", false, false);
        Assert.True(AlmanacContract.Result(envelope, false).Value<bool>("available"));
        // A listener envelope is not a Rooty answer.
        Assert.Throws<AlmanacContractException>(() => AlmanacContract.ParseEnvelope(Answer(operation: "almanac.rooty"), Message, "almanac.rooty", false, false));
    }

    [Fact]
    public void OnlyVersionOneOfAFlagIsSupported()
    {
        // The profile holds the number 1, the string "1", the number 2 and null.
        // centerPricingVersion is left out to cover a missing flag.
        var profile = JObject.Parse("{\"centerFinanceVersion\":1,\"centerBankVersion\":\"1\",\"centerCreditVersion\":2,\"centerPayerVersion\":null}");
        Assert.True(AlmanacContract.Supports(profile, "centerFinanceVersion"));
        // Only the number 1 counts: the string "1", a higher version, null and a missing key are
        // all refused.
        foreach (var flag in new[] { "centerBankVersion", "centerCreditVersion", "centerPayerVersion", "centerPricingVersion" })
        {
            Assert.False(AlmanacContract.Supports(profile, flag));
            // Unlike a bad answer, a missing capability gives the Unavailable message with
            // Uncertain false.
            var error = Assert.Throws<AlmanacContractException>(() => AlmanacContract.RequireVersion(profile, flag));
            Assert.Equal(AlmanacContract.Unavailable, error.Message);
            Assert.False(error.Uncertain);
        }
        AlmanacContract.RequireVersion(profile, "centerFinanceVersion");
    }

    /// <summary>
    /// The three unsupported-style codes, including the Rooty one, are told apart from rooty-error,
    /// which is a real failure.
    /// </summary>
    [Theory]
    [InlineData("unsupported-operation", true)]
    [InlineData("unknown-operation", true)]
    [InlineData("rooty-unsupported", true)]
    [InlineData("rooty-error", false)]
    public void AnUnsupportedCodeIsToldApartFromAFailure(string code, bool unsupported) =>
        Assert.Equal(unsupported, AlmanacContract.Unsupported(code));
}
