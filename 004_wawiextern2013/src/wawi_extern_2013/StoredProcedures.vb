Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Microsoft.SqlServer.Server
Imports System.IO
Imports System.Transactions

Namespace wawi_extern_2013
''' <summary>
''' CLR stored procedure that returns one result set with a single NVarChar(100) column, holding one
''' row per file name found directly in the folder given by pfad.
''' </summary>
Public Class StoredProcedures
    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Sub sp_pfad_auslesen(ByVal pfad As SqlString)
        Dim columns As SqlMetaData() = {New SqlMetaData("Dateiname", SqlDbType.NVarChar, 100)}
        Dim dirRecord As New SqlDataRecord(columns)

        Dim dirInfo As New DirectoryInfo(pfad.ToString())
        ' The result set is started before the folder check, so a missing folder still yields an
        ' empty result set rather than none.
        SqlContext.Pipe.SendResultsStart(dirRecord)
        If dirInfo.Exists Then
            For Each fi As FileInfo In dirInfo.GetFiles()
                ' The one record is reused, and each SendResultsRow sends its current value.
                dirRecord.SetValue(0, fi.Name)
                SqlContext.Pipe.SendResultsRow(dirRecord)
            Next
        End If
        SqlContext.Pipe.SendResultsEnd()
    End Sub
End Class
End Namespace
