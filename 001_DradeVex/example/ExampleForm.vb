Imports System.Windows.Forms
Imports DradeVex

' The host's part: a form holding a WindowsSearchControl, a property grid that sets it as a designer
' would, and a Search button that shows getWhereClause() in a read-only text box.
Public Class ExampleForm
    Inherits Form

    Private ReadOnly search As New WindowsSearchControl With {.Dock = DockStyle.Top}
    Private ReadOnly grid As New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = search}
    Private ReadOnly searchButton As New Button With {.Text = "Search", .Dock = DockStyle.Top}
    Private ReadOnly clause As New TextBox With {.ReadOnly = True, .Multiline = True, .Dock = DockStyle.Bottom, .Height = 100}

    Public Sub New()
        Text = "WindowsSearchControl example"
        Size = New Drawing.Size(500, 600)
        Controls.AddRange(New Control() {grid, clause, searchButton, search})
        AddHandler searchButton.Click, Sub() clause.Text = search.getWhereClause()
    End Sub

    <STAThread>
    Public Shared Sub Main()
        Application.Run(New ExampleForm())
    End Sub
End Class
