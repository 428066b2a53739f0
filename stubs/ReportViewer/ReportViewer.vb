' Stand-in for Microsoft's ReportViewer web control (Microsoft.Reporting.WebForms), which no registry
' serves here. Only what the pages call: the viewer keeps its LocalReport in the session across
' postbacks, shows it as HTML, and makes each row of a Drillthrough action a postback link.
Imports System.Web
Imports System.Web.UI

Namespace Microsoft.Reporting.WebForms

    Public Delegate Sub DrillthroughEventHandler(sender As Object, e As DrillthroughEventArgs)

    Public Class DrillthroughEventArgs
        Inherits EventArgs
        Public ReadOnly Property Report As LocalReport
        Public Sub New(report As LocalReport)
            Me.Report = report
        End Sub
    End Class

    Public Class ReportViewer
        Inherits Control
        Implements IPostBackEventHandler

        Private mReport As LocalReport
        Private mShown As LocalReport

        Public Event Drillthrough As DrillthroughEventHandler

        ' A first request starts a new report; a postback takes the one that the session holds.
        Public ReadOnly Property LocalReport As LocalReport
            Get
                If mReport Is Nothing Then
                    Dim key As String = "ReportViewer:" & UniqueID
                    If Page.IsPostBack Then mReport = TryCast(Page.Session(key), LocalReport)
                    If mReport Is Nothing Then
                        mReport = New LocalReport()
                        Page.Session(key) = mReport
                    End If
                End If
                Return mReport
            End Get
        End Property

        ' A click on a row: its index is the argument. The drillthrough report is shown in this response.
        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            mShown = LocalReport.Drillthrough(CInt(eventArgument))
            RaiseEvent Drillthrough(Me, New DrillthroughEventArgs(mShown))
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<table id=""" & ClientID & """ border=""1"">")
            For Each line In If(mShown, LocalReport).Lines()
                writer.Write("<tr>")
                For Each cell In line.Cells
                    Dim text As String = HttpUtility.HtmlEncode(cell)
                    If line.Drillthrough >= 0 Then text = "<a href=""" & Page.ClientScript.GetPostBackClientHyperlink(Me, line.Drillthrough.ToString()) & """>" & text & "</a>"
                    writer.Write("<td>" & text & "</td>")
                Next
                writer.Write("</tr>")
            Next
            writer.Write("</table>")
        End Sub
    End Class

    Public Class ReportDataSource
        Public Property Name As String
        Public Property Value As Object
        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class ReportParameter
        Public Property Name As String
        Public Property Values As New List(Of String)
        Public Sub New(name As String, value As String)
            Me.Name = name
            Values.Add(value)
        End Sub
    End Class

    Public Class ReportParameterInfo
        Public ReadOnly Property Values As IList(Of String)
        Public Sub New(values As IList(Of String))
            Me.Values = values
        End Sub
    End Class

    Public Class ReportParameterInfoCollection
        Inherits ObjectModel.ReadOnlyCollection(Of ReportParameterInfo)
        Public Sub New(list As IList(Of ReportParameterInfo))
            MyBase.New(list)
        End Sub
    End Class

    Public Class Warning
    End Class

    Public Delegate Function CreateStreamCallback(name As String, extension As String, encoding As Text.Encoding, mimeType As String, willSeek As Boolean) As Stream

End Namespace
