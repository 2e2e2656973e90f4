' Stand-in for Excel's automation object, which can't be had here. CreateObject("Excel.Application")
' finds it by its ProgId when its dll lies beside the program's exe. It holds only what importaXLS
' calls: Workbooks.Open reads a CSV (';' or ',' between cells), ActiveWorkbook is the workbook
' last opened, SaveAs(path, 20) writes its rows with a tab between cells, Close drops it, Quit lets
' go of the workbook.

<Runtime.InteropServices.ProgId("Excel.Application")>
Public Class Application

    Public ReadOnly Property Workbooks As Workbooks
    Public Property ActiveWorkbook As Workbook

    Public Sub New()
        Workbooks = New Workbooks(Me)
    End Sub

    Public Sub Quit()
        ActiveWorkbook = Nothing
    End Sub

End Class

Public Class Workbooks

    Private ReadOnly m_application As Application

    Friend Sub New(ByVal application As Application)
        m_application = application
    End Sub

    Public Function Open(ByVal path As String) As Workbook
        m_application.ActiveWorkbook = New Workbook(IO.File.ReadAllLines(path).Select(Function(line) line.Split(";"c, ","c)).ToList())
        Return m_application.ActiveWorkbook
    End Function

End Class

Public Class Workbook

    Private ReadOnly m_rows As List(Of String())

    Friend Sub New(ByVal rows As List(Of String()))
        m_rows = rows
    End Sub

    ' 20 is Excel's tab-separated text format, the only one that importaXLS asks for.
    Public Sub SaveAs(ByVal path As String, ByVal fileFormat As Integer)
        IO.File.WriteAllLines(path, m_rows.Select(Function(cells) String.Join(vbTab, cells)))
    End Sub

    Public Sub Close(ByVal saveChanges As Boolean)
        m_rows.Clear()
    End Sub

End Class
