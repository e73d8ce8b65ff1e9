/*
 * Decides whether text looks like a calculation and evaluates it with a recursive-descent parser
 * over doubles. The parser works in three levels, and its methods call each other in order of
 * precedence: sums and differences, then products, quotients and remainders, then powers. Below
 * those sit signs, parentheses, numbers, the constants pi and e, and function calls whose
 * arguments are separated by ';'. Every parse or math error is thrown as an exception and turned
 * into a false result by TryEvaluate, which also rejects non-finite values. Format turns a result
 * back into text.
 */
namespace Root.WinUI.Controls;

using System.Globalization;

internal static class CalculatorExpression
{
  internal static bool ContainsExpression(string text)
  {
    if (string.IsNullOrWhiteSpace(text))
      return false;

    string trimmed = text.Trim();

    // The scan starts at index 1 so a leading sign does not count: "-5" is not an expression, but
    // "5-3" and "12%" are.
    for (int i = 1; i < trimmed.Length; i++)
    {
      if ("+-*/^%():;×÷".Contains(trimmed[i]))
        return true;
    }

    // Any letter counts, because names such as pi or sqrt imply evaluation.
    foreach (char value in trimmed)
    {
      if (char.IsLetter(value))
        return true;
    }

    return false;
  }

  /// <summary>
  /// Division by zero, unknown names, bad arity and trailing text all end here as false. An
  /// overflow to infinity also returns false, through the IsFinite check.
  /// </summary>
  internal static bool TryEvaluate(string expression, out double result)
  {
    result = double.NaN;

    if (string.IsNullOrWhiteSpace(expression))
      return false;

    try
    {
      result = new Parser(expression).Parse();
      return double.IsFinite(result);
    }
    catch
    {
      return false;
    }
  }

  /// <summary>
  /// Up to 15 fractional digits with trailing zeros dropped, no group separator, and the current
  /// culture's decimal mark; for example, 2.50 formats as "2.5" or "2,5".
  /// </summary>
  internal static string Format(double value) => value.ToString("0.###############", CultureInfo.CurrentCulture);

  private sealed class Parser
  {
    private readonly string _text;
    private int _position;

    internal Parser(string text)
    {
      // The alternative operators are mapped up front, so the grammar only handles '*' and '/';
      // ':' also means division.
      _text = text.Replace('×', '*').Replace('÷', '/').Replace(':', '/');
    }

    internal double Parse()
    {
      double value = ParseExpression();
      SkipWhiteSpace();

      // Input left over after a full expression is an error, so "2 3" fails rather than returning
      // 2.
      if (_position != _text.Length)
        throw new FormatException();

      return value;
    }

    /// <summary>
    /// Operators group left to right: "10-3-2" gives (10-3)-2 = 5.
    /// </summary>
    private double ParseExpression()
    {
      double value = ParseTerm();

      while (true)
      {
        if (Take('+'))
          value += ParseTerm();
        else if (Take('-'))
          value -= ParseTerm();
        else
          return value;
      }
    }

    private double ParseTerm()
    {
      double value = ParsePower();

      while (true)
      {
        if (Take('*'))
        {
          value *= ParsePower();
        }
        else if (Take('/'))
        {
          // A zero divisor throws, so the caller sees failure rather than infinity.
          double divisor = ParsePower();

          if (divisor == 0)
            throw new DivideByZeroException();

          value /= divisor;
        }
        else if (Take('%'))
        {
          double divisor = ParsePower();

          if (divisor == 0)
            throw new DivideByZeroException();

          // This is the C# remainder, which takes the sign of the dividend: -7 % 3 gives -1.
          value %= divisor;
        }
        else
        {
          return value;
        }
      }
    }

    private double ParsePower()
    {
      double value = ParseUnary();

      // Recursing on the right makes powers group right to left: 2^3^2 is 2^9 = 512. A sign binds
      // tighter than '^' here, so "-2^2" evaluates (-2)^2 = 4.
      return Take('^') ? Math.Pow(value, ParsePower()) : value;
    }

    private double ParseUnary()
    {
      if (Take('+'))
        return ParseUnary();

      return Take('-') ? -ParseUnary() : ParsePrimary();
    }

    private double ParsePrimary()
    {
      if (Take('('))
      {
        double value = ParseExpression();
        Require(')');
        return value;
      }

      SkipWhiteSpace();

      // A number may begin with its separator, so ".5" and ",5" both read as 0.5.
      if (_position < _text.Length && (char.IsDigit(_text[_position]) || _text[_position] is ',' or '.'))
        return ParseNumber();

      // Any other letters must be pi, e (either in any case) or a function name followed by '('
      // and at least one argument.
      string name = ParseIdentifier();

      if (name.Equals("pi", StringComparison.OrdinalIgnoreCase))
        return Math.PI;

      if (name.Equals("e", StringComparison.OrdinalIgnoreCase))
        return Math.E;

      Require('(');
      List<double> args = [ParseExpression()];

      while (Take(';'))
        args.Add(ParseExpression());

      Require(')');

      return EvaluateFunction(name, args);
    }

    /// <summary>
    /// Either ',' or '.' is accepted as the decimal mark, but only one per number. A second one
    /// ends the number, so "1,2,3" stops at "1,2" and the rest fails as trailing text.
    /// </summary>
    private double ParseNumber()
    {
      SkipWhiteSpace();
      int start = _position;
      bool decimalSeparatorSeen = false;

      while (_position < _text.Length)
      {
        char value = _text[_position];

        if (char.IsDigit(value))
        {
          _position++;
        }
        else if (value is ',' or '.')
        {
          if (decimalSeparatorSeen)
            break;

          decimalSeparatorSeen = true;
          _position++;
        }
        else
        {
          break;
        }
      }

      string number = _text[start.._position].Replace(',', '.');

      // AllowDecimalPoint alone rejects signs, exponents and group separators, and a lone "."
      // fails here.
      if (!double.TryParse(number, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out double result))
        throw new FormatException();

      return result;
    }

    private string ParseIdentifier()
    {
      SkipWhiteSpace();
      int start = _position;

      while (_position < _text.Length && char.IsLetter(_text[_position]))
      {
        _position++;
      }

      if (start == _position)
        throw new FormatException();

      return _text[start.._position];
    }

    /// <summary>
    /// Names match in any case. A wrong argument count or out-of-range argument falls through to
    /// FormatException, for example sqrt of a negative number or mod by 0. pct(50) gives 0.5.
    /// </summary>
    private static double EvaluateFunction(string name, IReadOnlyList<double> args)
    {
      return name.ToLowerInvariant() switch
      {
        "sqrt" when args.Count == 1 && args[0] >= 0 => Math.Sqrt(args[0]),
        "abs" when args.Count == 1 => Math.Abs(args[0]),
        "round" when args.Count == 1 => Math.Round(args[0]),
        "round" when args.Count == 2 && args[1] is >= 0 and <= 15 => Math.Round(args[0], (int)args[1]),
        "floor" when args.Count == 1 => Math.Floor(args[0]),
        "ceil" or "ceiling" when args.Count == 1 => Math.Ceiling(args[0]),
        "min" when args.Count >= 2 => Min(args),
        "max" when args.Count >= 2 => Max(args),
        "pow" when args.Count == 2 => Math.Pow(args[0], args[1]),
        "mod" when args.Count == 2 && args[1] != 0 => args[0] % args[1],
        "pct" when args.Count == 1 => args[0] / 100,
        _ => throw new FormatException(),
      };
    }

    /// <summary>
    /// The caller guarantees at least two values, so reading index 0 is always valid.
    /// </summary>
    private static double Min(IReadOnlyList<double> values)
    {
      double value = values[0];

      for (int i = 1; i < values.Count; i++)
      {
        value = Math.Min(value, values[i]);
      }

      return value;
    }

    private static double Max(IReadOnlyList<double> values)
    {
      double value = values[0];

      for (int i = 1; i < values.Count; i++)
      {
        value = Math.Max(value, values[i]);
      }

      return value;
    }

    /// <summary>
    /// Whitespace is skipped before every check, and the position advances only on a match, so a
    /// failed Take lets the caller try another character.
    /// </summary>
    private bool Take(char expected)
    {
      SkipWhiteSpace();

      if (_position >= _text.Length || _text[_position] != expected)
        return false;

      _position++;
      return true;
    }

    private void Require(char expected)
    {
      if (!Take(expected))
        throw new FormatException();
    }

    private void SkipWhiteSpace()
    {
      while (_position < _text.Length && char.IsWhiteSpace(_text[_position]))
      {
        _position++;
      }
    }
  }
}
