' Small working replacement for the maker's library TPCommon, written from LandaRia's calls:
' the checks of ClientiFid.CheckItem and a plain stand-in for the maker's loggers.
Imports System.Text.RegularExpressions

Namespace TPCommon

    Public Class Stringhe
        ' An empty value is OK: the callers test the mandatory fields themselves.
        Public Shared Function ISNumTelOK(NumTel As String) As Boolean
            If String.IsNullOrWhiteSpace(NumTel) Then Return True
            Return Regex.IsMatch(NumTel.Trim(), "^\+?[0-9 ./()-]+$") AndAlso NumTel.Count(AddressOf Char.IsDigit) >= 3
        End Function

        Public Shared Function ISIndirizzoEMailOK(IndirizzoEMail As String) As Boolean
            If String.IsNullOrWhiteSpace(IndirizzoEMail) Then Return True
            Return Regex.IsMatch(IndirizzoEMail.Trim(), "^[^@\s]+@[^@\s]+\.[^@\s.]+$")
        End Function
    End Class

    ' Plain stand-in for the maker's loggers (ELMAH, DB): one line to the trace and to standard error.
    Public Class Log
        Public Enum LevelType
            INFO
            ERR
            InfoDebug
        End Enum

        Public Enum LoggerType
            ELMAH
            DB
        End Enum

        Public Shared Sub WriteLog(Level As LevelType, Logger As LoggerType, Message As String, Ex As Exception, Info As Object)
            Dim Line As String = String.Format("{0:s} {1} {2}: {3} {4}", Now, Level, Logger, Message, If(Ex Is Nothing, String.Empty, Ex.ToString()))
            Trace.WriteLine(Line)
            Console.Error.WriteLine(Line)
        End Sub
    End Class

End Namespace
