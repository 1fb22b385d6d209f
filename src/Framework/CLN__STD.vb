Imports System.Globalization
Imports System.Reflection

Namespace CLN__STD

    ''' <summary>
    ''' Exception raised by the data-access classes, carrying the message built by GestError.
    ''' </summary>
    Public Class NTSException
        Inherits Exception

        Public Sub New(ByVal strMessage As String)
            MyBase.New(strMessage)
        End Sub
    End Class

    ''' <summary>
    ''' Conversions and SQL literals shared by the data-access classes.
    ''' </summary>
    Public Module CLNSTD

        Private ReadOnly ciIta As New CultureInfo("it-IT")

        '--- Null- and DBNull-safe conversions ----------------------------------------------------
        Public Function NTSCStr(ByVal oValue As Object) As String
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
            Return oValue.ToString
        End Function

        Public Function NTSCDec(ByVal oValue As Object) As Decimal
            Dim decOut As Decimal = 0
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
            If TypeOf oValue Is String Then
                Decimal.TryParse(CStr(oValue).Trim, NumberStyles.Any, CultureInfo.CurrentCulture, decOut)
                Return decOut
            End If
            Return Convert.ToDecimal(oValue, CultureInfo.CurrentCulture)
        End Function

        Public Function NTSCInt(ByVal oValue As Object) As Integer
            Return CInt(NTSCDec(oValue))
        End Function

        Public Function NTSCDate(ByVal oValue As Object) As Date
            Dim dtOut As Date = Nothing
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return Nothing
            If TypeOf oValue Is Date Then Return CDate(oValue)
            Date.TryParse(oValue.ToString, CultureInfo.CurrentCulture, DateTimeStyles.None, dtOut)
            Return dtOut
        End Function

        '--- SQL literals ---------------------------------------------------------------------------
        Public Function CStrSQL(ByVal oValue As Object) As String
            Return "'" & NTSCStr(oValue).Replace("'", "''") & "'"
        End Function

        Public Function CDblSQL(ByVal oValue As Object) As String
            Return NTSCDec(oValue).ToString(CultureInfo.InvariantCulture)
        End Function

        ' yyyyMMdd is read the same way by SQL Server whatever its language, and by the stand-in. An
        ' empty or unreadable date is NULL (no date): SQL Server's datetime has no year 1.
        Public Function CDataSQL(ByVal oValue As Object) As String
            Dim dtValue As Date = NTSCDate(oValue)
            If dtValue = Date.MinValue Then Return "NULL"
            Return "'" & dtValue.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "'"
        End Function

        Public Function CDataOraSQL(ByVal oValue As Object) As String
            Return "'" & NTSCDate(oValue).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        '--- Numbers and dates ----------------------------------------------------------------------
        Public Function ArrDbl(ByVal dValue As Decimal, ByVal nDecimali As Integer) As Decimal
            Return Math.Round(dValue, nDecimali, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>A date written in the code as dd/MM/yyyy, as a short date of the current culture.</summary>
        Public Function IntSetDate(ByVal strData As String) As String
            Return Date.ParseExact(strData, "d/M/yyyy", ciIta).ToShortDateString
        End Function

        ''' <summary>The last day of the month of the given date, as a short date.</summary>
        Public Function FineMese(ByVal strData As String) As String
            Dim dtData As Date = NTSCDate(strData)
            Return New Date(dtData.Year, dtData.Month, Date.DaysInMonth(dtData.Year, dtData.Month)).ToShortDateString
        End Function

        ''' <summary>Hours in hundredths (1.50 = one hour and a half) to hours.minutes (1.30).</summary>
        Public Function ConvOra100Ora60(ByVal dOre As Decimal) As Decimal
            Dim dIntere As Decimal = Math.Truncate(dOre)
            Return dIntere + Math.Round((dOre - dIntere) * 60, 0, MidpointRounding.AwayFromZero) / 100
        End Function

        ''' <summary>Hours.minutes (1.30) to minutes (90).</summary>
        Public Function ConvOra60Minuti(ByVal dOre As Decimal) As Decimal
            Dim dIntere As Decimal = Math.Truncate(dOre)
            Return dIntere * 60 + Math.Round((dOre - dIntere) * 100, 0, MidpointRounding.AwayFromZero)
        End Function

        '--- Errors and custom classes --------------------------------------------------------------
        ''' <summary>
        ''' The message for an exception, with the SQL text when one is given. An exception that these classes
        ''' built already (NTSException, SOLNONEXException), which each level of a call catches and throws
        ''' again, keeps its message as it is.
        ''' </summary>
        Public Function GestError(ByVal ex As Exception, ByVal oCaller As Object, Optional ByVal strSQL As String = "", _
                                  Optional ByVal strInfoError As String = "", Optional ByVal strMsgAgg As String = "", _
                                  Optional ByVal bMostra As Boolean = True) As String
            If TypeOf ex Is NTSException OrElse TypeOf ex Is SOLNONEXException Then Return ex.Message
            Dim strMsg As String = ex.Message
            If oCaller IsNot Nothing Then strMsg = oCaller.GetType.Name & ": " & strMsg
            If strInfoError <> "" Then strMsg = strInfoError & " - " & strMsg
            If strMsgAgg <> "" Then strMsg &= vbCrLf & strMsgAgg
            If strSQL <> "" Then strMsg &= vbCrLf & "SQL: " & strSQL
            Return strMsg
        End Function

        ''' <summary>
        ''' When oCustomClass has a public method with the caller's name and arity, calls it with the
        ''' values of oParams, writes the ByRef results back into oParams, hands its return value back
        ''' in oOut and returns True. Otherwise returns False.
        ''' </summary>
        Public Function CheckInvokeCustomFunction(ByVal oCustomClass As Object, ByVal oCaller As Object, ByVal mbCaller As MethodBase, _
                                                  ByVal oParams As ArrayList, ByRef oOut As Object) As Boolean
            If oCustomClass Is Nothing Then Return False
            Dim piCaller() As ParameterInfo = mbCaller.GetParameters
            Dim miFound As MethodInfo = Nothing
            For Each mi As MethodInfo In oCustomClass.GetType.GetMethods(BindingFlags.Public Or BindingFlags.Instance)
                Dim piCustom() As ParameterInfo = mi.GetParameters
                If mi.Name <> mbCaller.Name OrElse piCustom.Length <> piCaller.Length Then Continue For
                Dim bStessiTipi As Boolean = True
                For i As Integer = 0 To piCaller.Length - 1
                    If Not piCustom(i).ParameterType.Equals(piCaller(i).ParameterType) Then bStessiTipi = False
                Next
                If miFound Is Nothing OrElse bStessiTipi Then miFound = mi
            Next
            If miFound Is Nothing Then Return False
            Dim oArgs() As Object = oParams.ToArray
            ' Unwrapped, an exception of the custom method reaches the caller as it was thrown.
            oOut = miFound.Invoke(oCustomClass, BindingFlags.DoNotWrapExceptions, Nothing, oArgs, Nothing)
            For i As Integer = 0 To oArgs.Length - 1
                oParams(i) = oArgs(i)
            Next
            Return True
        End Function

    End Module
End Namespace
