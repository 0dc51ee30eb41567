Partial Public Class MainWindow
    ''' <summary>
    ''' Held for the window's lifetime, so the Valve001 dialogs and the log window all work through
    ''' one Kernel.
    ''' </summary>
    Private Kernel As Kernel

    Public Sub New()
        InitializeComponent()
        ' The DataSet that System.xml's DataSetItem names must be a resource before the Kernel reads
        ' the configuration.
        Dim DataSet As New System.Data.DataSet("MainDataSet")
        DataSet.Tables.Add("RealData").Columns.Add("Value", GetType(Double))
        DataSet.Tables("RealData").Rows.Add(0.0)
        ' The resource key is the same string as the DataSet's own name.
        Resources.Add("MainDataSet", DataSet)
        Kernel = New Kernel(Me)
    End Sub

    Private Sub Valve001_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Valve001.Click
        Dim dlg As New TwoButtons(Kernel, "VALVE001", "VALVE001", "OPEN", "CLOSE", "VALVE001_CMD", True)
        dlg.Show()
    End Sub

    Private Sub ShowLog_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ShowLog.Click
        ' LOGMSG is the same key that YesNo passes to Kernel.GetWindow when it adds its log lines.
        Kernel.LoadWindow("LOGMSG")
    End Sub
End Class
