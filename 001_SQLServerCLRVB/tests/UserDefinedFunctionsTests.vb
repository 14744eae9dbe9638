' Calls the functions with SqlString arguments, as SQL Server does.
Public Class UserDefinedFunctionsTests

  <Fact>
  Public Sub IsNumericTellsWhetherTextFitsTheType()
    ' Five digits with two after the point fit exactly in decimal(5,2).
    Assert.True(UserDefinedFunctions.fnIsNumeric(New SqlString("123.45"), "decimal(5,2)").Value)
    Assert.False(UserDefinedFunctions.fnIsNumeric(New SqlString("12a"), "int").Value)
  End Sub

  <Fact>
  Public Sub ToDecimalConvertsText()
    Assert.Equal(12.5D, UserDefinedFunctions.fnToDecimal(New SqlString("12.50")).Value)
  End Sub

  <Fact>
  Public Sub BitRefusesASignAndValuesOverOne()
    Assert.True(UserDefinedFunctions.fnIsNumeric(New SqlString("1"), "bit").Value)
    ' An explicit plus sign is rejected for bit even though the digit alone passes.
    Assert.False(UserDefinedFunctions.fnIsNumeric(New SqlString("+1"), "bit").Value)
    Assert.False(UserDefinedFunctions.fnIsNumeric(New SqlString("2"), "bit").Value)
  End Sub

  <Fact>
  Public Sub DecimalAllowsPrecisionMinusScaleDigitsBeforeThePointNotCountingTheSign()
    ' The type name is matched despite surrounding spaces and mixed case, and the minus sign
    ' doesn't count toward the three integer digits that 5 minus 2 allows.
    Assert.True(UserDefinedFunctions.fnIsNumeric(New SqlString("-123.45"), " Decimal(5,2) ").Value)
    Assert.False(UserDefinedFunctions.fnIsNumeric(New SqlString("1234.5"), "decimal(5,2)").Value)
    ' With precision equal to scale, a single leading zero is still expected to pass.
    Assert.True(UserDefinedFunctions.fnIsNumeric(New SqlString("0.5"), "decimal(2,2)").Value)
  End Sub

  <Fact>
  Public Sub SmallmoneyKeepsToItsRange()
    Assert.True(UserDefinedFunctions.fnIsNumeric(New SqlString("-214748.3648"), "smallmoney").Value)
    ' The same magnitude with a plus sign is rejected, so the range isn't symmetric.
    Assert.False(UserDefinedFunctions.fnIsNumeric(New SqlString("214748.3648"), "smallmoney").Value)
  End Sub

  <Fact>
  Public Sub UnknownTypeNameGivesFalse()
    ' Comparing with SqlBoolean.False checks that the result is a non-null false.
    Assert.Equal(SqlBoolean.False, UserDefinedFunctions.fnIsNumeric(New SqlString("1"), "varchar"))
  End Sub

  <Fact>
  Public Sub ToDecimalReadsHexDropsDollarsFoldsDoublePointsAndGivesNullWhenItWillNotParse()
    ' Hex 1F is 16 + 15 = 31.
    Assert.Equal(31D, UserDefinedFunctions.fnToDecimal(New SqlString("0x1F")).Value)
    Assert.Equal(1.5D, UserDefinedFunctions.fnToDecimal(New SqlString("$1..5")).Value)
    Assert.True(UserDefinedFunctions.fnToDecimal(New SqlString("abc")).IsNull)
  End Sub

End Class
