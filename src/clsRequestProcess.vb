' Loads pending requests, splits them by source and processes each source's requests on its own
' thread. ProcessstStart reads two result sets, filters the request rows by Request_CreatedFrom
' and starts one thread per source value. ProcessRequest then walks that group's rows in ID order
' and passes each request's XML, interface mode and ID to clsXMLtransformation.
Option Strict Off

Imports CommonLib
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Threading

Public Class clsRequestProcess
    Private sql As String
    Private objDal As NewDal
    Enum DeploymentMode
        Stub = 0
        Testing = 1
        Production = 2
    End Enum

    Public Sub ProcessstStart()
        Dim ds As New DataSet
        Dim dt As DataTable
        Dim dv As DataView

        objDal = New NewDal
        Try

            sql = "UspGetPendingRequest"
            Dim objSqlconnection As New SqlClient.SqlConnection(clsStaticParameter.DbConnectionStringMain)
            ds = objDal.GetDataSetBySqlQueryTimer(sql, "tblRequest", objSqlconnection, 0)

            ' The procedure is expected to return two tables: table 0 holds the request rows and
            ' table 1 holds one row per source value. When only one table comes back, its first
            ' row is read as ErrorNumber and ErrorMessage and logged instead.
            If ds.Tables.Count > 1 Then
                Dim objThread As System.Threading.Thread
                For i As Integer = 0 To ds.Tables(1).Rows.Count - 1

                    ' Keeps only the current source's rows, sorted by ID, then copies them into a
                    ' separate DataTable, so each thread works on its own rows and not on the
                    ' shared DataSet.
                    dv = New DataView(ds.Tables(0), "Request_CreatedFrom = '" & ds.Tables(1).Rows(i)("Request_CreatedFrom") & "'", "ID", DataViewRowState.CurrentRows)

                    dt = dv.ToTable

                    ' Threads are started and not joined, so this method returns while groups may
                    ' still be processing. Each thread name ends with the first ID in its group.
                    objThread = New System.Threading.Thread(AddressOf ProcessRequest)
                    objThread.Priority = Threading.ThreadPriority.Highest
                    objThread.Name = "SheduleReportThread" & dt.Rows(0)("ID")
                    objThread.Start(dt)

                Next i
            Else
                clsWriteErrorLog.WriteLogFilethrd("RENVOLINService : ProcessstStart()", ds.Tables(0).Rows(0)("ErrorNumber"), "", ds.Tables(0).Rows(0)("ErrorMessage"), "", "", "")

            End If

        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("RENVOLINService : ReportGroup()- ProcessstStart", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")

        End Try

    End Sub

    Public Sub ProcessRequest(ByVal tblRequestList As DataTable)
        Dim i, iRequestId, iRequest_Interface_Mode As Integer
        Dim xmlDocRENVOLINRequest As New XmlDocument
        Dim xmlDocRENVOLINResponse As New XmlDocument
        Try

            ' The catch is inside the loop, so an exception on one row is logged and the group's
            ' later rows still run; rows already handed over are not retried.
            For i = 0 To tblRequestList.Rows.Count - 1
                Try
                    ' LoadXml replaces the entire content of the reused document, so nothing from
                    ' the previous row carries over.
                    xmlDocRENVOLINRequest.LoadXml(Convert.ToString(tblRequestList.Rows(i)("Request_XML")))
                    iRequestId = Convert.ToInt32(tblRequestList.Rows(i)("ID"))
                    iRequest_Interface_Mode = Convert.ToInt32(tblRequestList.Rows(i)("Interface_Mode"))

                    Dim objXmlTransform As New clsXMLtransformation
                    xmlDocRENVOLINResponse = objXmlTransform.RequesXmlTransformation(xmlDocRENVOLINRequest, iRequest_Interface_Mode, iRequestId)


                Catch ex As Exception
                    clsWriteErrorLog.WriteLogFilethrd("RENVOLIN Service : ProcessRequest ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
                End Try
            Next

        Finally
            If System.Threading.Thread.CurrentThread.IsAlive Then
                System.Threading.Thread.CurrentThread.Abort()
            End If
        End Try

    End Sub
End Class
