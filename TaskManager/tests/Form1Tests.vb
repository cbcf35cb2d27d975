Imports System.Reflection
Imports TaskManager

Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test gets its own shown
    ''' form, and Dispose closes it.
    ''' </summary>
    Private ReadOnly Form As New Form1()

    Public Sub New()
        Form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
    End Sub

    ''' <summary>
    ''' Finds the row whose second column (the process id) matches; returns Nothing when no row
    ''' matches.
    ''' </summary>
    Private Function Row(id As Integer) As ListViewItem
        For Each item As ListViewItem In Form.ListView1.Items
            If item.SubItems(1).Text = id.ToString() Then Return item
        Next
        Return Nothing
    End Function

    Private Sub ClickHeader(column As Integer)
        ' OnColumnClick is protected, so reflection raises the ColumnClick event as a real header
        ' click would.
        GetType(ListView).GetMethod("OnColumnClick", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(Form.ListView1, {New ColumnClickEventArgs(column)})
    End Sub

    Private Function Column(index As Integer) As List(Of String)
        Return Form.ListView1.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(index).Text).ToList()
    End Function

    <Fact>
    Public Sub StartListsRunningProcesses()
        Assert.Equal("Task Manager LITE", Form.Text)
        Assert.Equal(4, Form.ListView1.Columns.Count)
        Dim own As Process = Process.GetCurrentProcess()
        Dim item As ListViewItem = Row(own.Id)
        Assert.NotNull(item)
        Assert.Equal(own.ProcessName, item.Text)
        ' Memory is expected with exactly two decimals, for example "12.34 MB".
        Assert.Matches("^\d+\.\d\d MB$", item.SubItems(2).Text)
        Assert.Equal(4, item.SubItems.Count)
    End Sub

    <Fact>
    Public Sub RefreshShowsStartedAndDropsEndedProcesses()
        Dim child As Process = Process.Start("sleep", "60")
        ' The list doesn't update by itself: a new process appears only after Refresh.
        Assert.Null(Row(child.Id))
        Form.btnRefresh.PerformClick()
        Assert.NotNull(Row(child.Id))
        child.Kill()
        ' Waiting for exit first means the second refresh can no longer see the process.
        child.WaitForExit()
        Form.btnRefresh.PerformClick()
        Assert.Null(Row(child.Id))
    End Sub

    <Fact>
    Public Sub HeaderClicksSortAscendingThenDescending()
        ClickHeader(1)
        ' Ids are parsed so the order is checked numerically, not as text.
        Dim ids As List(Of Integer) = Column(1).Select(Function(t) Integer.Parse(t)).ToList()
        Assert.Equal(ids.OrderBy(Function(i) i), ids)
        ' A second click on the same header reverses the order.
        ClickHeader(1)
        ids = Column(1).Select(Function(t) Integer.Parse(t)).ToList()
        Assert.Equal(ids.OrderByDescending(Function(i) i), ids)
        ClickHeader(2)
        ' Val reads the leading number, so "12.34 MB" gives 12.34.
        Dim mb As List(Of Double) = Column(2).Select(Function(t) Val(t)).ToList()
        Assert.Equal(mb.OrderBy(Function(m) m), mb)
        ClickHeader(0)
        Dim names As List(Of String) = Column(0)
        Assert.Equal(names.OrderBy(Function(n) n, StringComparer.CurrentCulture), names)
    End Sub

    <Fact>
    Public Sub EndProcessEndsSelectedRowOnly()
        Dim child As Process = Process.Start("sleep", "60")
        Form.btnRefresh.PerformClick()
        ' With no row selected, End Process must leave the child running.
        Form.btnEndProcess.PerformClick()
        Assert.NotNull(Row(child.Id))
        Row(child.Id).Selected = True
        Form.btnEndProcess.PerformClick()
        ' Passes only if the child exits within 5000 ms.
        Assert.True(child.WaitForExit(5000))
        Assert.Null(Row(child.Id))
    End Sub
End Class
