' Stand-in for the host program's J2 helper library: event arguments, errors, the spreadsheet import
' and the extension members that IxnoNex calls.
Imports System.Runtime.CompilerServices
Imports ExcelDataReader

Namespace J2.J2EventArg

    Public Class LogMessageEventArgs
        Inherits EventArgs

        Public Enum enumSeverity
            MESSAGE
            WARNING
        End Enum

        Public Property Message As String
        Public Property Severity As enumSeverity
    End Class

    ''' <summary>Asks the host for a value: it reads Parameter, fills ReturnObject or sets Cancel.</summary>
    Public Class ReturnObjectEventArgs
        Inherits CancelEventArgs

        Public Sub New(parameter As Object)
            Me.Parameter = parameter
        End Sub

        Public ReadOnly Property Parameter As Object
        Public Property ReturnObject As Object
    End Class

    Public Delegate Sub ReturnObjectEventHandler(sender As Object, e As ReturnObjectEventArgs)

End Namespace

Namespace J2.J2Errors

    Public Class myAppException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace

Namespace J2

    Public Class J2ImportExport
        ''' <summary>Reads the first worksheet: the first row names the columns, each further row is one DataRow.</summary>
        Public Shared Function ImportXLSX(oDataStream As StreamReader) As DataTable
            Dim dt As New DataTable()
            Using reader = ExcelReaderFactory.CreateOpenXmlReader(oDataStream.BaseStream)
                If Not reader.Read() Then Return dt
                For c = 0 To reader.FieldCount - 1
                    dt.Columns.Add(Convert.ToString(reader.GetValue(c)), GetType(Object))
                Next
                While reader.Read()
                    Dim dr = dt.NewRow()
                    For c = 0 To Math.Min(reader.FieldCount, dt.Columns.Count) - 1
                        dr(c) = If(reader.GetValue(c), DBNull.Value)
                    Next
                    dt.Rows.Add(dr)
                End While
            End Using
            Return dt
        End Function
    End Class

    Public Module Extensions

        <Extension>
        Public Function FormatWith(format As String, ParamArray args As Object()) As String
            Return String.Format(format, args)
        End Function

        <Extension>
        Public Function IsNullOrEmpty(value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function

        <Extension>
        Public Function ToFileInfo(path As String) As FileInfo
            Return New FileInfo(path)
        End Function

        ''' <summary>At most the first length characters.</summary>
        <Extension>
        Public Function Left(value As String, length As Integer) As String
            Return If(value.Length <= length, value, value.Substring(0, length))
        End Function

        <Extension>
        Public Function LastWriteTime(assembly As Reflection.Assembly) As Date
            Return File.GetLastWriteTime(assembly.Location)
        End Function

        <Extension>
        Public Function AssemblyVersion(assembly As Reflection.Assembly) As Version
            Return assembly.GetName().Version
        End Function

        ''' <summary>Rounds half away from zero.</summary>
        Public Function NumRound(value As Decimal, decimals As Integer) As Decimal
            Return Math.Round(value, decimals, MidpointRounding.AwayFromZero)
        End Function

    End Module

End Namespace
