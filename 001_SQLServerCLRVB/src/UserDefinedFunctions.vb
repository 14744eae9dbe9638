' Two SQL Server CLR scalar functions that read a SQL string as a number. fnIsNumeric picks a
' target SQL type name, attempts the matching SqlTypes conversion, and adds range or digit checks
' for some types. fnToDecimal converts a string to a decimal after light cleanup. Neither function
' keeps state between calls.
Imports System
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Microsoft.SqlServer.Server


Public Class UserDefinedFunctions

  ''' <summary>
  ''' The type name is trimmed and lowercased, so "INT" and "int" match. An unknown name and any
  ''' conversion that throws both leave the False set at the start.
  ''' </summary>
  <Microsoft.SqlServer.Server.SqlFunction()> _
  Public Shared Function fnIsNumeric(ByVal field As SqlString, ByVal sqltype As String) As SqlBoolean
    Dim strMsgError As String = String.Empty
    Dim sqlReturn As New SqlBoolean(0)
    Dim strtype As String = sqltype.Trim.ToLower
    Dim strformat As String = String.Empty
    ' For "decimal(5,2)", strformat becomes "5,2" and strtype becomes "decimal".
    If strtype.Contains("(") Then
      strformat = strtype.Substring(strtype.IndexOf("(") + 1).Replace(")", "").Trim
      strtype = strtype.Substring(0, strtype.IndexOf("("))
    End If
    Try
      Select Case strtype
        Case "bigint"
          Dim sqlint As New SqlInt64
          ' A null field converts to a null SqlInt64, so it returns False. Text that does not
          ' parse throws and lands in the Catch.
          sqlint = field.ToSqlInt64
          If Not sqlint.IsNull Then
            sqlReturn = True
          End If
        Case "bit"
          ' Signs are rejected before parsing, so "+1" and "-0" fail. Only a byte value of 0 or 1
          ' passes.
          If field.Value.Contains("+") OrElse field.Value.Contains("-") Then
            sqlReturn = False
          Else
            Dim sqlbit As New SqlByte
            sqlbit = field.ToSqlByte
            If Not sqlbit.IsNull AndAlso (sqlbit = 0 OrElse sqlbit = 1) Then
              sqlReturn = True
            End If
          End If
        Case "decimal", "numeric"
          Dim sqldec As New SqlTypes.SqlDecimal
          sqldec = field.ToSqlDecimal
          If Not sqldec.IsNull Then
            sqlReturn = True
            If strformat.Length > 0 Then
              Dim formats As String()
              formats = strformat.Split(",".ToCharArray)
              ' Only integer digits are checked, against precision minus scale. Fraction digits
              ' are not counted, and a precision that is missing or not positive skips the check.
              If formats.Length > 0 Then
                Dim intPrecision As Integer = 0
                Integer.TryParse(formats(0), intPrecision)
                If intPrecision > 0 Then
                  If formats.Length > 1 Then
                    Dim intScale As Integer = 0
                    Integer.TryParse(formats(1), intScale)
                    intPrecision = intPrecision - intScale
                  End If
                  ' The leading space and trailing "." guarantee a point to find for whole
                  ' numbers, and dropping "-" and leading zeros keeps the sign and the 0 of 0.5 out
                  ' of the digit count.
                  Dim strInteger As String = " " & sqldec.ToString.Replace("-", "") & "."
                  strInteger = strInteger.Substring(0, strInteger.IndexOf(".")).Trim.TrimStart("0"c)
                  ' For "decimal(5,2)" and "1234.5", 3 integer digits are allowed, but "1234" has
                  ' 4, so the result is False.
                  If strInteger.Length > intPrecision Then
                    sqlReturn = False
                  End If
                End If
              End If
            End If
          End If
        Case "float"
          Dim sqlfloat As New SqlTypes.SqlDouble
          sqlfloat = field.ToSqlDouble
          If Not sqlfloat.IsNull Then
            sqlReturn = True
          End If
        Case "int"
          Dim sqlint As New SqlInt32
          sqlint = field.ToSqlInt32
          If Not sqlint.IsNull Then
            sqlReturn = True
          End If
        Case "money"
          Dim sqlmoney As New SqlTypes.SqlMoney
          sqlmoney = field.ToSqlMoney
          If Not sqlmoney.IsNull Then
            sqlReturn = True
          End If
        Case "real"
          Dim sqlReal As New SqlTypes.SqlSingle
          sqlReal = field.ToSqlSingle
          If Not sqlReal.IsNull Then
            sqlReturn = True
          End If
        Case "smallint"
          Dim sqlsmall As New SqlInt16
          sqlsmall = field.ToSqlInt16
          If Not sqlsmall.IsNull Then
            sqlReturn = True
          End If
        Case "smallmoney"
          Dim sqlsmallmoney As New SqlTypes.SqlMoney
          ' smallmoney is parsed as money and then limited to the smallmoney range.
          sqlsmallmoney = field.ToSqlMoney
          If Not sqlsmallmoney.IsNull Then
            If sqlsmallmoney.Value >= -214748.3648 AndAlso sqlsmallmoney.Value <= 214748.3647 Then
              sqlReturn = True
            End If
          End If
        Case "tinyint"
          Dim sqltinyint As New SqlTypes.SqlByte
          ' SqlByte parsing rejects values outside 0 to 255, so only those values return True.
          sqltinyint = field.ToSqlByte
          If Not sqltinyint.IsNull Then
            sqlReturn = True
          End If
        Case Else
          strMsgError = "Invalid format option"
      End Select
    Catch ex As Exception
      If Not String.IsNullOrEmpty(strMsgError) Then
        sqlReturn = SqlTypes.SqlBoolean.Null
      End If
    End Try
    Return sqlReturn
  End Function

  <Microsoft.SqlServer.Server.SqlFunction()> _
  Public Shared Function fnToDecimal(ByVal field As SqlString) As <SqlFacet(Precision:=28, Scale:=8)> SqlDecimal
    Dim dec As New SqlDecimal
    ' When the field is null or any step throws, the value created on the line above is returned
    ' unchanged.
    If Not field.IsNull Then
      Try
        Dim sqldec As SqlDecimal
        ' A "0x" prefix is read as base 16, so "0x1F" becomes "31".
        If field.Value.StartsWith("0x") Then
          field = Convert.ToInt64(field.Value, 16).ToString
        End If
        ' Dollar signs are removed and doubled points are collapsed, so "$1..5" becomes "1.5".
        field = field.Value.Replace("..", ".").Replace("$", "")
        sqldec = field.ToSqlDecimal
        If Not sqldec.IsNull Then
          dec = sqldec
        End If
      Catch ex As Exception

      End Try
    End If
    Return dec
  End Function


End Class
