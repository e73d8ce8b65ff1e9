/*
 * Tests CalculatorExpression.TryEvaluate on operator precedence, functions, decimal marks and
 * failures, and Format on culture output. Every evaluation case expects true and the value; every
 * failing case expects false and NaN.
 */
using System.Globalization;
using Root.WinUI.Controls;
using Xunit;

namespace Almanac.Tests;

public class CalculatorExpressionTests
{
    /// <summary>
    /// 2 ^ 3 ^ 2 is 2 ^ 9 = 512, so power groups to the right. -2 ^ 2 is 4, so the unary minus
    /// binds tighter than power. ÷, × and : are accepted as division and multiplication signs, and
    /// % is the remainder.
    /// </summary>
    [Theory]
    [InlineData("2 + 3 * 4", 14)]
    [InlineData("(2 + 3) * 4", 20)]
    [InlineData("10 - 4 - 3", 3)]
    [InlineData("2 * 3 ^ 2", 18)]
    [InlineData("2 ^ 3 ^ 2", 512)]
    [InlineData("-2 ^ 2", 4)]
    [InlineData("8 ÷ 2 × 3", 12)]
    [InlineData("7 : 2", 3.5)]
    [InlineData("10 % 3", 1)]
    public void EvaluatesOperatorsByPrecedenceWithRightAssociativePower(string expression, double expected)
    {
        Assert.True(CalculatorExpression.TryEvaluate(expression, out double result));
        // Results are compared to twelve decimal places, which absorbs floating-point rounding.
        Assert.Equal(expected, result, 12);
    }

    /// <summary>
    /// round(2.346;2) gives 2.35 and pct(20) gives 0.2. mod(10;3) + ceil(2.2) - floor(2.8) is 1 + 3
    /// - 2 = 2.
    /// </summary>
    [Theory]
    [InlineData("min(2;5;3)", 2)]
    [InlineData("max(2; 5; 3) + 1", 6)]
    [InlineData("round(2.346;2)", 2.35)]
    [InlineData("pow(2;3) * sqrt(25)", 40)]
    [InlineData("100*pct(20)", 20)]
    [InlineData("mod(10;3) + ceil(2.2) - floor(2.8)", 2)]
    [InlineData("2 * pi", 2 * Math.PI)]
    public void EvaluatesFunctionsWithSemicolonSeparatedArguments(string expression, double expected)
    {
        Assert.True(CalculatorExpression.TryEvaluate(expression, out double result));
        Assert.Equal(expected, result, 12);
    }

    [Fact]
    public void ReadsEitherDecimalMarkAndWritesTheCulturesOwn()
    {
        CultureInfo previous = CultureInfo.CurrentCulture;
        try
        {
            // Both a comma and a dot are read as the decimal mark in one expression, whatever the
            // culture: 1.25 + 1.25 = 2.5.
            Assert.True(CalculatorExpression.TryEvaluate("1,25 + 1.25", out double result));
            Assert.Equal(2.5, result);

            // Format writes the current culture's mark, so the same 2.5 prints as "2,5" in de-DE
            // and "2.5" in en-US.
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            Assert.Equal("2,5", CalculatorExpression.Format(result));
            CultureInfo.CurrentCulture = new CultureInfo("en-US");
            Assert.Equal("2.5", CalculatorExpression.Format(result));
        }
        finally
        {
            // CurrentCulture is restored so that later tests on this thread are not affected.
            CultureInfo.CurrentCulture = previous;
        }
    }

    [Theory]
    [InlineData("1 / 0")]
    [InlineData("5 % (2 - 2)")]
    [InlineData("mod(1;0)")]
    [InlineData("foo(2)")]
    [InlineData("tau")]
    [InlineData("(2 + 3")]
    [InlineData("2 + 3)")]
    [InlineData("min(2;3")]
    public void FailsWithNaNOnDivisionByZeroUnknownNamesAndUnbalancedBrackets(string expression)
    {
        Assert.False(CalculatorExpression.TryEvaluate(expression, out double result));
        Assert.True(double.IsNaN(result));
    }
}
