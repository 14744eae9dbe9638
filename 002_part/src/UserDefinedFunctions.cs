/*
 * SQL Server CLR scalar functions that turn text into numbers or test whether text fits a numeric
 * SQL type. Each function parses its SqlString with the SqlTypes conversion methods and swallows
 * parse or overflow exceptions, so bad input gives a default result instead of an error.
 * fnToDecimal first rewrites hex, doubled points and dollar signs before parsing. fnIsNumeric
 * picks a target type from a name such as decimal(5,2) and, for decimal and numeric, also checks
 * the integer digits against precision minus scale. The functions share no state and can be called
 * in any order.
 */
using System;
using System.Data.SqlTypes;

using Microsoft.SqlServer.Server;


/// <summary>
///  Class of conversion Functions.
/// </summary>
public class UserDefinedFunctions
{

    /// <summary>
    /// Converts string to Numeric Decimal.
    /// </summary>
    /// <param name="field">Any string.</param>
    /// <return>Numeric Value.</return>
    [return: SqlFacet(Precision = 28, Scale = 8)]
    [SqlFunction()]
    public static SqlDecimal fnToDecimal(SqlString field)
    {

        // Stays at its default-constructed value unless parsing fully succeeds, so null input and
        // any failure inside the try block return it unchanged.
        SqlDecimal decValue = new SqlDecimal();
        if (!field.IsNull)
        {
            try
            {

                // A 0x prefix marks hexadecimal, and Convert.ToInt64 with base 16 accepts that
                // prefix, so "0x1A" becomes the decimal text "26" before the normal parse. Values
                // beyond the Int64 range throw and end in the catch.
                if (field.Value.StartsWith("0x")) field = Convert.ToInt64(field.Value, 16).ToString();
                // Collapses doubled points in a single left-to-right pass and drops dollar signs,
                // so "$12..50" becomes "12.50".
                field = field.Value.Replace("..", ".").Replace("$", "");
                // Unparsable text throws here rather than giving null, and the empty catch turns
                // that into the default result. The SqlFacet on the return declares the value to
                // SQL Server as decimal(28,8).
                SqlDecimal decTemp = field.ToSqlDecimal();

                if (!decTemp.IsNull)
                {
                    decValue = decTemp;
                }
            }
            catch (Exception)
            {

            }
        }

        return (decValue);
    }

    /// <summary>
    /// Check is value is valid for format as specified.
    /// e.g Date is valid for Numeric
    /// </summary>
    /// <param name="field">SqlString.</param>
    /// <param name="sqltype">Numeric Type like int, float etc.</param>
    /// <return>boolean value.</return>
    [SqlFunction()]
    public static SqlBoolean fnIsNumeric(SqlString field, string sqltype)
    {
        // Starts false, so an unknown type name, a failed parse or an out-of-range value all
        // report false.
        SqlBoolean sbIsValid = new SqlBoolean(0);
        string sErrMessage = string.Empty;

        // Get Sqltype and Option, example decimal(3,2).
        string sCheckType = sqltype.Trim().ToLower();
        string sFormat = string.Empty;

        // Parse the Input type for format.
        if (sCheckType.Contains("("))
        {
            // For "decimal(5,2)" this gives sFormat "5,2" and sCheckType "decimal". The type name
            // is matched only against the text before the parenthesis.
            sFormat = sCheckType.Substring(sCheckType.IndexOf("(") + 1).Replace(")", "").Trim();
            sCheckType = sCheckType.Substring(0, sCheckType.IndexOf("("));
        }

        try
        {
            // Each case relies on the SqlString conversion throwing for text that is unparsable or
            // outside the target type's range. The catch below absorbs that, leaving the result
            // false.
            switch (sCheckType)
            {
                case ("bigint"):
                    SqlInt64 bValue = new SqlInt64();
                    bValue = field.ToSqlInt64();
                    if (!bValue.IsNull) sbIsValid = true;
                    break;
                case ("bit"):
                    // Signs are refused outright, so "+1" and "-0" are false even though they
                    // would parse. Only parsed values of 0 and 1 count as valid.
                    if (!field.Value.Contains("+") &&
                        !field.Value.Contains("-"))
                    {
                        SqlByte bitValue = new SqlByte();
                        bitValue = field.ToSqlByte();
                        if (!bitValue.IsNull && (bitValue == 0 || bitValue == 1))
                            sbIsValid = true;
                    }
                    else
                        sbIsValid = false;

                    break;
                case ("decimal"):
                case ("numeric"):
                    SqlDecimal decValue = new SqlDecimal();
                    decValue = field.ToSqlDecimal();
                    if (!decValue.IsNull)
                    {
                        sbIsValid = true;

                        /// This code is to check precision and scale is allowed.
                        if (sFormat.Length > 0)
                        {
                            // Split format for precision, scale.
                            string[] sArr = sFormat.Split(",".ToCharArray());

                            if (sArr.Length > 0)
                            {
                                /// SQL Server, Precision >=1 and <=38.
                                int precisionValue = 0;
                                // Unparsable or zero precision leaves precisionValue at 0, which
                                // skips the digit check and keeps the value valid.
                                int.TryParse(sArr[0], out precisionValue);

                                if (precisionValue > 0)
                                {
                                    // If there is scale.
                                    if (sArr.Length > 1)
                                    {
                                        int scale = 0;
                                        // SQL Server, default scale must >= 0 and <= p. 
                                        int.TryParse(sArr[1], out scale);

                                        // Turns precision into the number of digits allowed before
                                        // the point. For decimal(5,2) that is 3, so 1234.5 fails
                                        // and 123.45 passes.
                                        precisionValue = precisionValue - scale;
                                    }
                                    // The minus sign is removed and a trailing point is appended
                                    // so IndexOf always finds one, so the integer part is
                                    // everything before the first point, leading zeros dropped;
                                    // 123.45 gives "123", 42 gives "42", 0.5 gives "".
                                    string sText = " " + decValue.ToString().Replace("-", "") + ".";
                                    string sInteger = sText.Substring(0, sText.IndexOf(".")).Trim().TrimStart('0');

                                    if (sInteger.Length > precisionValue) sbIsValid = false;
                                }
                            }
                        }
                    }
                    break;
                case ("float"):
                    SqlDouble d = new SqlDouble();
                    d = field.ToSqlDouble();
                    if (!d.IsNull) sbIsValid = true;
                    break;
                case ("int"):
                    SqlInt32 i = new SqlInt32();
                    i = field.ToSqlInt32();
                    if (!i.IsNull) sbIsValid = true;
                    break;
                case ("money"):
                    SqlMoney m = new SqlMoney();
                    m = field.ToSqlMoney();
                    if (!m.IsNull) sbIsValid = true;
                    break;
                case ("real"):
                    SqlSingle s = new SqlSingle();
                    s = field.ToSqlSingle();
                    if (!s.IsNull) sbIsValid = true;
                    break;
                case ("smallint"):
                    SqlInt16 sn = new SqlInt16();
                    sn = field.ToSqlInt16();
                    if (!sn.IsNull) sbIsValid = true;
                    break;
                case ("smallmoney"):
                    SqlMoney sm = new SqlMoney();
                    sm = field.ToSqlMoney();
                    if (!sm.IsNull)
                    {

                        // The text is parsed as money, then held to the smallmoney bounds, so
                        // 300000 parses but is reported false.
                        if (sm.Value >= -214748.3648m &&
                            sm.Value <= 214748.3647m)
                        {

                            sbIsValid = true;
                        }
                    }
                    break;
                case ("tinyint"):
                    SqlByte sb = new SqlByte();
                    // SqlByte holds 0 to 255, so "256" or "-1" throws and the result stays false.
                    sb = field.ToSqlByte();
                    if (!sb.IsNull) sbIsValid = true;
                    break;
                // Not a Valid format.
                default:
                    // An unrecognized name sets only the message. Nothing throws, so the result
                    // stays false.
                    sErrMessage = "Invalid format option";
                    break;
            }
        }
        catch (Exception)
        {
            if (!string.IsNullOrEmpty(sErrMessage))
            {
                sbIsValid = SqlBoolean.Null;
            }
        }

        return (sbIsValid);
    }

    /// <summary>
    /// Converts string to Float.
    /// </summary>
    /// <param name="field">Any string.</param>
    /// <return>Double Value.</return>
    [SqlFunction()]
    public static SqlDouble fnToFloat(SqlString field)
    {
        SqlDouble dValue = new SqlDouble();

        try
        {
            // Unparsable text throws here, and the empty catch returns the default-constructed
            // SqlDouble instead.
            dValue = field.ToSqlDouble();

        }
        catch (Exception)
        {
        }

        return dValue;

    }
}
