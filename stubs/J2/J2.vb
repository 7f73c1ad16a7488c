' Stand-in for the host program's SDK: the helpers of namespace J2 that the plug-in calls.
Imports System.Runtime.CompilerServices

Namespace J2
    Public Module String_Extensions
        <Extension()> Public Function FormatWith(s As String, ParamArray args() As Object) As String
            Return String.Format(s, args)
        End Function

        <Extension()> Public Function IsNullOrEmpty(s As String) As Boolean
            Return String.IsNullOrEmpty(s)
        End Function

        ''' <summary>The first Length characters; a shorter text stays whole.</summary>
        <Extension()> Public Function Left(s As String, Length As Integer) As String
            Return If(s.Length > Length, s.Substring(0, Length), s)
        End Function
    End Module

    Public Module Numeric_Extensions
        Public Function NumRound(Of T)(Value As T, Decimals As Integer) As T
            Return CType(Convert.ChangeType(Math.Round(Convert.ToDecimal(Value), Decimals, MidpointRounding.AwayFromZero), GetType(T)), T)
        End Function
    End Module

    Public Module Assembly_Extensions
        <Extension()> Public Function LastWriteTime(a As System.Reflection.Assembly) As Date
            Return System.IO.File.GetLastWriteTime(a.Location)
        End Function

        <Extension()> Public Function AssemblyVersion(a As System.Reflection.Assembly) As Version
            Return a.GetName.Version
        End Function
    End Module

    Namespace J2EventArg
        ''' <summary>Asks the host for an object: ReturnObject carries the question and the answer.</summary>
        Public Class ReturnObjectEventArgs
            Inherits System.ComponentModel.CancelEventArgs
            Public Property ReturnObject As Object

            Public Sub New(ReturnObject As Object)
                Me.ReturnObject = ReturnObject
            End Sub
        End Class
    End Namespace

    Namespace J2Errors
        Public Class myAppException
            Inherits Exception

            Public Sub New(Message As String)
                MyBase.New(Message)
            End Sub
        End Class
    End Namespace

    Namespace J2Logs
        Public Module modLog
            ''' <summary>There is no event log here: the error goes to standard error.</summary>
            Public Sub WriteErrorToEventLog(ex As Exception, EventID As Integer)
                Console.Error.WriteLine("Error {0}: {1}", EventID, ex)
            End Sub
        End Module
    End Namespace
End Namespace
