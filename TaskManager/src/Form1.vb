' Lists running processes with their name, ID, working-set memory and window title, and lets the
' user refresh the list, end the selected process and sort by column. LoadProcesses rebuilds every
' row from scratch and runs on load, on refresh and after each end-process attempt. A header click
' updates SortColumn and the list's Sorting, then installs a new comparer holding that column and
' direction.
Namespace TaskManager
Public Class Form1
    ''' <summary>
    ''' Index of the last clicked column; -1 matches no real column, so the first header click
    ''' always starts ascending.
    ''' </summary>
    Private SortColumn As Integer = -1

    Private Sub LoadProcesses()
        ListView1.Items.Clear()
        Dim processes As Process() = Process.GetProcesses()
        For Each proc As Process In processes
            ' The item is added only after all four cells are read, so a process whose properties
            ' throw leaves no partial row.
            Try
                Dim lvi As New ListViewItem(proc.ProcessName) ' Kolom 1: Nama
                lvi.SubItems.Add(proc.Id.ToString())          ' Kolom 2: ID
                ' WorkingSet64 is in bytes; dividing twice by 1024 gives MB, e.g. 52428800 bytes
                ' shows as "50.00 MB", with a point in every culture, as Val reads it when sorting.
                lvi.SubItems.Add((proc.WorkingSet64 / 1024 / 1024).ToString("F2", Globalization.CultureInfo.InvariantCulture) & " MB") ' Kolom 3: Memori
                lvi.SubItems.Add(proc.MainWindowTitle)      ' Kolom 4: Judul
                ListView1.Items.Add(lvi)
            Catch ex As Exception
                ' Abaikan proses yang dilindungi sistem
            End Try
        Next
    End Sub
    Private Class ListViewItemComparer
        Implements IComparer
        Private ColumnIndex As Integer
        Private Order As SortOrder
        Public Sub New(columnIndex As Integer, order As SortOrder)
            Me.ColumnIndex = columnIndex
            Me.Order = order
        End Sub

        Public Function Compare(x As Object, y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim item1 As ListViewItem = CType(x, ListViewItem)
            Dim item2 As ListViewItem = CType(y, ListViewItem)

            ' Bandingkan berdasarkan kolom yang dipilih
            Dim result As Integer = String.Compare(item1.SubItems(ColumnIndex).Text, item2.SubItems(ColumnIndex).Text)

            ' Untuk kolom ID (index 1) dan Memori (index 2), bandingkan sebagai angka
            If ColumnIndex = 1 Or ColumnIndex = 2 Then ' ID = 1, Memori = 2
                ' Val reads leading digits and stops at other characters, so comparing numbers
                ' puts ID "900" before "1234", which plain string order would reverse.
                Dim val1 As Double = Val(item1.SubItems(ColumnIndex).Text.Replace(" MB", ""))
                Dim val2 As Double = Val(item2.SubItems(ColumnIndex).Text.Replace(" MB", ""))
                result = val1.CompareTo(val2)
            End If

            ' Jika urutan menurun, balikkan hasil
            If Order = SortOrder.Descending Then
                ' Negation flips only the sign, so equal items still compare as 0 in both
                ' directions.
                result = -result
            End If

            Return result
        End Function
    End Class

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Konfigurasi ListView
        ListView1.View = View.Details
        ListView1.Columns.Add("Nama Proses", 200)
        ListView1.Columns.Add("ID Proses", 100)
        ListView1.Columns.Add("Memori (MB)", 100)
        ListView1.Columns.Add("Judul Jendela", 300)
        ListView1.FullRowSelect = True
        ListView1.Sorting = SortOrder.None
        LoadProcesses()
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        LoadProcesses()
    End Sub

    Private Sub btnEndProcess_Click(sender As Object, e As EventArgs) Handles btnEndProcess.Click
        If ListView1.SelectedItems.Count = 0 Then Return
        Try
            ' If the process has already exited, the lookup throws and its message is shown; the
            ' list reloads afterwards in both cases.
            Process.GetProcessById(CInt(ListView1.SelectedItems(0).SubItems(1).Text)).Kill() ' Kolom 2: ID
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        LoadProcesses()
    End Sub
    Private Sub ListView1_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles ListView1.ColumnClick
        ' Clicking the same column toggles direction; any other column resets to ascending.
        If e.Column = SortColumn Then
            If ListView1.Sorting = SortOrder.Ascending Then
                ListView1.Sorting = SortOrder.Descending
            Else
                ListView1.Sorting = SortOrder.Ascending
            End If
        Else
            SortColumn = e.Column
            ListView1.Sorting = SortOrder.Ascending
        End If

        ' Built after the toggle so it captures the new direction; assigning a sorter makes the
        ' list re-sort with it.
        ListView1.ListViewItemSorter = New ListViewItemComparer(e.Column, ListView1.Sorting)
    End Sub
End Class
End Namespace
