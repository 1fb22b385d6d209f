''' <summary>Exception raised by the lookups of the document classes, carrying the message built by GestError.</summary>
Public Class SOLNONEXException
    Inherits Exception

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class

''' <summary>The key of one stock document, which writes its own WHERE clause on testmag.</summary>
Public Class SOLNONEXDoc
    Public strDitta As String = ""
    Public strTipork As String = ""
    Public nAnno As Integer
    Public strSerie As String = " "
    Public lNumdoc As Integer

    Public Function GeneraWhere() As String
        Return "testmag.codditt = " & CStrSQL(strDitta) & _
               " AND testmag.tm_tipork = " & CStrSQL(strTipork) & _
               " AND testmag.tm_anno = " & nAnno & _
               " AND testmag.tm_serie = " & CStrSQL(strSerie) & _
               " AND testmag.tm_numdoc = " & lNumdoc
    End Function
End Class
