' A Windows Forms data grid that splits its width evenly among the visible columns of a bound
' DataTable. It redoes this whenever its size or data source changes, or when the count of visible
' columns in the bound table changes. ResizeColumns does the work: it makes sure a table style and
' a template text box column exist, then maps the style to the source table and gives each column
' a style cloned from the template. The table is stored in the WithEvents field only after a full
' pass, so column events come only from the table last sized.
Option Explicit On 
Option Strict On

Imports System.ComponentModel

Public Class AutoResizingDataGrid

    Public Sub New(ByVal Container As IContainer)
        MyClass.New()
        Container.Add(Me)
    End Sub

    Public Sub New()
        MyBase.New()
        myTableStyle = Nothing
        myTextBoxColumnStyle = Nothing
        myDataTable = Nothing

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private WithEvents myTableStyle As DataGridTableStyle
    Private WithEvents myTextBoxColumnStyle As ClonableDataGridTextBoxColumn
    ''' <summary>
    ''' This is cleared at the start of each ResizeColumns pass and set to the bound table at its
    ''' end, which moves the ColumnChanged subscription to the current table.
    ''' </summary>
    Private WithEvents myDataTable As DataTable

    ''' <summary>
    ''' Adopts the first existing table style, or creates one when there is none, and returns at
    ''' once if that style is already in use.
    ''' </summary>
    Private Sub setMyTableStyles()
        If TableStyles.Count > 0 Then
            If myTableStyle Is TableStyles.Item(0) Then Return
            myTableStyle = TableStyles.Item(0)
        Else
            myTableStyle = New DataGridTableStyle
        End If

        If myTextBoxColumnStyle Is Nothing Then
            myTextBoxColumnStyle = New ClonableDataGridTextBoxColumn
        Else
            Dim co As DataGridColumnStyle

            ' Text box columns met before the template lose their mapping name. If the template is
            ' found, the jump keeps it; if not, a fresh template is made.
            For Each co In myTableStyle.GridColumnStyles
                If co Is myTextBoxColumnStyle Then GoTo exists
                If TypeOf co Is DataGridTextBoxColumn Then co.MappingName = ""
            Next

            myTextBoxColumnStyle = New ClonableDataGridTextBoxColumn

exists:
        End If

        TableStyles.AddRange(New DataGridTableStyle() {myTableStyle})
        myTableStyle.DataGrid = Me
        myTableStyle.GridColumnStyles.AddRange(New DataGridColumnStyle() {myTextBoxColumnStyle})
        myTableStyle.HeaderForeColor = System.Drawing.SystemColors.ControlText
        myTableStyle.MappingName = ""
        myTableStyle.RowHeadersVisible = False

        ' Clones take this format and the width of 90 until ResizeColumns sets their widths.
        myTextBoxColumnStyle.Format = DoubleFormat
        myTextBoxColumnStyle.FormatInfo = Nothing
        myTextBoxColumnStyle.MappingName = ""
        myTextBoxColumnStyle.Width = 90
    End Sub

    Public Sub ResizeColumns()
        setMyTableStyles()
        myDataTable = Nothing

        Dim ds As DataTable
        ' A source that is not a DataTable ends the pass with no table hooked.
        Try
            ds = CType(Me.DataSource, DataTable)
        Catch ex As InvalidCastException
            Exit Sub
        Catch ex2 As NullReferenceException
            Exit Sub
        End Try
        If ds Is Nothing Then Exit Sub
        If ds.Columns.Count = 0 Then Exit Sub

        Dim nrOfCols As Integer = nrVisibleColumns(ds)
        If nrOfCols = 0 Then Exit Sub

        Dim freeSpace As Integer = 3
        If myTableStyle.RowHeadersVisible Then freeSpace += RowHeaderWidth

        ' For example, a width of 400 with no row headers and four visible columns gives CType(397
        ' / 4) = 99, minus 2, so 97 pixels each.
        Dim ColWidth As Integer = CType((Me.Width - freeSpace) / nrOfCols, Integer) - 2

        myTableStyle.MappingName = ds.TableName

        Dim dc As DataColumn
        For Each dc In ds.Columns
            Dim ts As ClonableDataGridTextBoxColumn
            ' Columns that already have a style keep it; only new columns get a clone of the
            ' template, named after the column.
            If Not myTableStyle.GridColumnStyles.Contains(dc.ColumnName) Then
                ts = myTextBoxColumnStyle.Clone()
                ts.MappingName = dc.ColumnName
                ts.HeaderText = dc.ColumnName
                myTableStyle.GridColumnStyles.Add(ts)
            End If

            ' Hidden columns stay in the style but get width zero, so they take none of the shared
            ' space.
            If dc.ColumnMapping = MappingType.Hidden Then
                myTableStyle.GridColumnStyles.Item(dc.ColumnName).Width = 0
            Else
                myTableStyle.GridColumnStyles.Item(dc.ColumnName).Width = ColWidth
            End If
        Next

        myDataTable = ds
    End Sub

    Private Function nrVisibleColumns(ByVal dt As DataTable) As Integer
        nrVisibleColumns = 0

        Dim dc As DataColumn
        For Each dc In dt.Columns
            If dc.ColumnMapping <> MappingType.Hidden Then
                nrVisibleColumns += 1
            End If
        Next
    End Function

    Private Sub me_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        ResizeColumns()
    End Sub

    Private Sub me_DataSourceChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DataSourceChanged
        ResizeColumns()
    End Sub

    Private Sub me_ColumnChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) Handles myDataTable.ColumnChanged
        ' The Static count survives between calls, so a resize runs only when the number of
        ' visible columns differs from the one seen last.
        Static oldNrOfCols As Integer = 0
        Dim newNrOfCols As Integer = nrVisibleColumns(myDataTable)
        If oldNrOfCols = newNrOfCols Then Exit Sub
        oldNrOfCols = newNrOfCols

        ResizeColumns()
    End Sub

    Friend Class ClonableDataGridTextBoxColumn
        Inherits DataGridTextBoxColumn

        Public Sub New()
            MyBase.New()
        End Sub

        Friend Function Clone() As ClonableDataGridTextBoxColumn
            ' Copies the display settings but not MappingName, which the caller sets for each data
            ' column.
            Dim t As New ClonableDataGridTextBoxColumn

            t.Alignment = MyBase.Alignment
            t.Format = MyBase.Format
            t.FormatInfo = MyBase.FormatInfo
            t.HeaderText = MyBase.HeaderText
            t.Site = MyBase.Site
            t.Width = MyBase.Width

            Return t
        End Function
    End Class
End Class
