/*
 * Checks the text-parsing functions through xUnit facts, each wrapping its input in SqlString and
 * asserting on Value or IsNull of what comes back. The facts share no state, so their order does
 * not matter.
 */
using System.Data.SqlTypes;

using Xunit;

/// <summary>
///  Calls the functions with SqlString arguments, as SQL Server does.
/// </summary>
public class UserDefinedFunctionsTests
{
    [Fact]
    public void IsNumericTellsWhetherTextFitsTheType()
    {
        Assert.True(UserDefinedFunctions.fnIsNumeric(new SqlString("123.45"), "decimal(5,2)").Value);
        Assert.False(UserDefinedFunctions.fnIsNumeric(new SqlString("12a"), "int").Value);
    }

    [Fact]
    public void ToDecimalConvertsText()
    {
        Assert.Equal(12.5m, UserDefinedFunctions.fnToDecimal(new SqlString("12.50")).Value);
    }

    [Fact]
    public void ToFloatConvertsTextAndGivesNullWhenItWillNotParse()
    {
        Assert.Equal(1000.0, UserDefinedFunctions.fnToFloat(new SqlString("1e3")).Value);
        Assert.True(UserDefinedFunctions.fnToFloat(new SqlString("abc")).IsNull);
    }

    [Fact]
    public void BitRefusesASignAndValuesOverOne()
    {
        Assert.True(UserDefinedFunctions.fnIsNumeric(new SqlString("1"), "bit").Value);
        Assert.False(UserDefinedFunctions.fnIsNumeric(new SqlString("+1"), "bit").Value);
        Assert.False(UserDefinedFunctions.fnIsNumeric(new SqlString("2"), "bit").Value);
    }

    [Fact]
    public void DecimalAllowsPrecisionMinusScaleDigitsBeforeThePointNotCountingTheSign()
    {
        // The sign is not counted, and the type name must match despite padding and case: 5 minus
        // 2 leaves 3 integer digits, which 123 fills.
        Assert.True(UserDefinedFunctions.fnIsNumeric(new SqlString("-123.45"), " Decimal(5,2) ").Value);
        Assert.False(UserDefinedFunctions.fnIsNumeric(new SqlString("1234.5"), "decimal(5,2)").Value);
        // A scale equal to the precision leaves no integer digits, yet a lone leading zero must
        // still pass.
        Assert.True(UserDefinedFunctions.fnIsNumeric(new SqlString("0.5"), "decimal(2,2)").Value);
    }

    [Fact]
    public void SmallmoneyKeepsToItsRange()
    {
        Assert.True(UserDefinedFunctions.fnIsNumeric(new SqlString("-214748.3648"), "smallmoney").Value);
        // Smallmoney ends at 214748.3647, so one unit past it fails while the lower bound itself
        // passes.
        Assert.False(UserDefinedFunctions.fnIsNumeric(new SqlString("214748.3648"), "smallmoney").Value);
    }

    [Fact]
    public void UnknownTypeNameGivesFalse()
    {
        // This compares with SqlBoolean.False instead of reading Value, so an unknown type must
        // give False rather than SqlBoolean.Null.
        Assert.Equal(SqlBoolean.False, UserDefinedFunctions.fnIsNumeric(new SqlString("1"), "varchar"));
    }

    [Fact]
    public void ToDecimalReadsHexDropsDollarsFoldsDoublePointsAndGivesNullWhenItWillNotParse()
    {
        Assert.Equal(31m, UserDefinedFunctions.fnToDecimal(new SqlString("0x1F")).Value);
        // The dollar sign is dropped and the doubled point folds to one, so 1..5 reads as 1.5.
        Assert.Equal(1.5m, UserDefinedFunctions.fnToDecimal(new SqlString("$1..5")).Value);
        Assert.True(UserDefinedFunctions.fnToDecimal(new SqlString("abc")).IsNull);
    }
}
