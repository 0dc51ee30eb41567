' Loads the System.xml configuration into in-memory tables of windows, PLC devices with their word
' and bit points, derived real-data items and logical bit states, then writes to those devices by
' tag name. The constructor registers the main window, builds the Delegates binder, calls ReadXML,
' creates the acquisition and archive workers around one shared event manager and starts a
' background timer thread. ReadXML must keep its order: windows before display items, devices
' before the searches that resolve real-data arguments and logical bit items, and each real data
' before any later real data that refers to it. The Set methods find a point by tag across
' PlcArray, write through that device's connection while holding its Resource lock, show failures
' in a message box and log every outcome to the LOGMSG window.
Imports System.Threading
Imports System.Xml.Linq
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class Kernel
    ''' <summary>
    ''' Background thread started at the end of the constructor to run TimerThreadTask.
    ''' </summary>
    Dim trd As Thread
    ''' <summary>
    ''' Cycle times in milliseconds, read from the ParameterArray section of System.xml by ReadXML.
    ''' </summary>
    Public TicksMilliSecond, AcquisitionCycleMilliSecond, ArchiveCycleMilliSecond As Integer
    ''' <summary>
    ''' Folder paths from the DataLogFolder entries with %MyDocuments% expanded by ReplaceString;
    ''' OperationLogFolderArray is filled the same way from OperationLogFolder entries.
    ''' </summary>
    Public DataLogFolderArray As String()
    Public OperationLogFolderArray As String()
    ''' <summary>
    ''' One entry per Window element of System.xml; LoadWindow searches it by Tag to create windows
    ''' that were not created at startup.
    ''' </summary>
    Private WindowInfoArray As WindowInfo()
    ''' <summary>
    ''' Maps a window tag to its live instance; the key MainWindow is set by the constructor and is
    ''' needed by ChangeStyle and by the data-set lookup in ReadXML.
    ''' </summary>
    Public WindowHashTable As New Hashtable
    ''' <summary>
    ''' Indexed by device position in System.xml; the device indexes stored by SearchWordGet and
    ''' SearchBitGet are positions in this array.
    ''' </summary>
    Public PlcArray As PLC()
    ''' <summary>
    ''' Holds only the main window's ComStatus label, set in the constructor after ReadXML.
    ''' </summary>
    Public ComStatus As Label()
    Private DataAcquisition As DataAcquisition
    Private Archive As Archive
    Private Delegates As Delegates
    ''' <summary>
    ''' One lock object per PLC, at the same index as PlcArray; the Set methods hold
    ''' Resource(DeviceID) around each write so writes to one device do not overlap. It is Shared,
    ''' so every Kernel instance uses the same locks and each ReadXML replaces them.
    ''' </summary>
    Public Shared Resource As Object()

    'AsItem
    Private WordGetQuerryArray As GetQuerry()
    ''' <summary>
    ''' Indexed in XML order; an Argument of type RealData stores a position in this array as its
    ''' Id.
    ''' </summary>
    Public RealDataArray As RealData()
    Public LogicalItemArray As LogicalItem()
    Public ShotNo As Integer
    ''' <summary>
    ''' The same event manager is passed to both DataAcquisition and Archive.
    ''' </summary>
    Private WithEvents em As New EventManager

    Public Delegate Sub ChangeTextCallback(ByVal Control As Control, ByVal Text As String)
    ''' <summary>
    ''' Sets a label's text from any thread: off the UI thread it calls itself again synchronously
    ''' through the control's Dispatcher and returns, so the assignment only runs on the owning
    ''' thread. The control must be a Label, or the DirectCast throws InvalidCastException.
    ''' </summary>
    Public Sub ChangeText(Control As Control, Text As String)
        If Not Control.Dispatcher.CheckAccess() Then Control.Dispatcher.Invoke(New ChangeTextCallback(AddressOf ChangeText), {Control, Text}) : Exit Sub
        DirectCast(Control, Label).Content = Text
    End Sub

    Public Delegate Sub ChangeStyleCallback(ByVal control As Control, ByVal style As String)
    ''' <summary>
    ''' Applies the style found under the key style in the main window's resources, marshalling to
    ''' the UI thread the same way as ChangeText; FindResource throws when the key is missing.
    ''' </summary>
    Public Sub ChangeStyle(control As Control, style As String)
        If Not control.Dispatcher.CheckAccess() Then control.Dispatcher.Invoke(New ChangeStyleCallback(AddressOf ChangeStyle), {control, style}) : Exit Sub
        control.Style = DirectCast(WindowHashTable("MainWindow"), MainWindow).FindResource(style)
    End Sub

    ''' <summary>
    ''' Stamps msg with the current local time as year, month and day followed by hours, minutes and
    ''' seconds, and appends it to the window registered as LOGMSG, which must already be in
    ''' WindowHashTable.
    ''' </summary>
    Private Sub AddMsg(msg As String, flag As Boolean)
        Me.GetWindow(Of LOGMSG)("LOGMSG").AddMsg(Date.Now.ToString("yyyyMMdd HH:mm:ss ") + msg, True)
    End Sub

    ''' <summary>
    ''' Casts the instance registered under TagName to T; an unknown tag yields Nothing when T is a
    ''' reference type.
    ''' </summary>
    Public Function GetWindow(Of T)(TagName As String) As T
        Return CType(WindowHashTable(TagName), T)
    End Function

    Public Sub New(MainWindow As MainWindow)
        ' Registered before ReadXML, because windows created there receive Me and the data-set
        ' lookups in ReadXML resolve resources through the main window.
        WindowHashTable("MainWindow") = MainWindow
        ' Created before ReadXML, which binds every CalcDelegate, ShowDelegate and ChangedDelegate
        ' to methods on this instance.
        Me.Delegates = New Delegates(Me)

        ReadXML()

        Me.ComStatus = New Label() {Me.GetWindow(Of MainWindow)("MainWindow").ComStatus}
        DataAcquisition = New DataAcquisition(em, Me)
        Archive = New Archive(em, Me)
        trd = New Thread(AddressOf TimerThreadTask)
        ' IsBackground lets the process exit without waiting for this thread.
        trd.IsBackground = True
        trd.Start()
    End Sub

    ''' <summary>
    ''' Creates a new instance for the window whose Tag matches, replacing any instance already
    ''' stored under that tag, and shows it when its OpenMode is Visible; an unknown tag only shows
    ''' a message.
    ''' </summary>
    Public Sub LoadWindow(Tag As String)
        Dim index As Integer = -1
        For i As Integer = 0 To WindowInfoArray.Count - 1
            If WindowInfoArray(i).Tag = Tag Then index = i : Exit For
        Next

        If index = -1 Then MessageBox.Show("[LoadWindow] Tag string didn't Match.(" + Tag + ")") : Exit Sub
        WindowHashTable(Tag) = WindowInfoArray(index).CreateInstance(Me)
        If WindowInfoArray(index).OpenMode = "Visible" Then DirectCast(WindowHashTable(Tag), Window).Show()
    End Sub

    Public Function ReplaceString(Original As String) As String
        ' Only the token %MyDocuments% is expanded, to the current user's Documents folder; other
        ' text passes through unchanged.
        Return Original.Replace("%MyDocuments%", System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
    End Function

    ''' <summary>
    ''' Parses System.xml from the working directory into all configuration tables; a missing file
    ''' or any of the checked configuration errors shows a message and ends the program with End.
    ''' </summary>
    Public Sub ReadXML()
        If System.IO.File.Exists("System.xml") Then
            Dim x As XDocument = XDocument.Load("System.xml")

            ' Attribute strings are converted to Integer implicitly, so a non-numeric Value
            ' throws.
            TicksMilliSecond = x.<SystemRoot>.<ParameterArray>.<TicksMilliSecond>(0).@Value
            AcquisitionCycleMilliSecond = x.<SystemRoot>.<ParameterArray>.<AcquisitionCycleMilliSecond>(0).@Value
            ArchiveCycleMilliSecond = x.<SystemRoot>.<ParameterArray>.<ArchiveCycleMilliSecond>(0).@Value

            Dim DataLogFolders = From item In x.<SystemRoot>.<ParameterArray>.<DataLogFolderArray>.<DataLogFolder> Select item
            ' ReDim to Count - 1 gives an empty array when there are no entries.
            ReDim DataLogFolderArray(DataLogFolders.Count - 1)
            For i As Integer = 0 To DataLogFolders.Count - 1 : DataLogFolderArray(i) = ReplaceString(DataLogFolders(i).@Value) : Next

            Dim OperationLogFolders = From item In x.<SystemRoot>.<ParameterArray>.<OperationLogFolderArray>.<OperationLogFolder> Select item
            ReDim OperationLogFolderArray(OperationLogFolders.Count - 1)
            For i As Integer = 0 To OperationLogFolders.Count - 1 : OperationLogFolderArray(i) = ReplaceString(OperationLogFolders(i).@Value) : Next

            'WindowArray
            Dim Windows = From item In x.<SystemRoot>.<ParameterArray>.<WindowArray>.<Window> Select item

            ReDim WindowInfoArray(Windows.Count - 1)

            Dim Tag, ClassName, LoadTiming, OpenMode As String
            For w As Integer = 0 To Windows.Count - 1
                Tag = Windows(w).@Tag
                ClassName = Windows(w).@ClassName
                LoadTiming = Windows(w).@LoadTiming
                OpenMode = Windows(w).@OpenMode
                WindowInfoArray(w) = New WindowInfo(Tag, ClassName, LoadTiming, OpenMode)

                ' Only windows with LoadTiming Initial exist at this point; the DisplayItem
                ' lookups further down can reach only these windows and the main window.
                If LoadTiming = "Initial" Then
                    WindowHashTable(WindowInfoArray(w).Tag) = WindowInfoArray(w).CreateInstance(Me)
                    If OpenMode = "Visible" Then DirectCast(WindowHashTable(WindowInfoArray(w).Tag), Window).Show()
                End If
            Next

            ' Only Device elements with Type PLC are loaded, and their order fixes the device
            ' indexes used everywhere else.
            Dim Devices = From item In x.<SystemRoot>.<DeviceArray>.<Device> Where item.@Type = "PLC" Select item

            ReDim PlcArray(Devices.Count - 1)
            ' Lock objects are recreated here, one per device.
            ReDim Resource(PlcArray.GetLength(0) - 1)
            ' The Integer length serves as the condition: zero devices ends the program, and any
            ' other count fills every slot with a fresh lock object.
            If Resource.GetLength(0) Then
                For i As Integer = 0 To Resource.GetLength(0) - 1 : Resource(i) = New Object : Next
            Else
                MessageBox.Show("Device undefined") : End
            End If

            Dim DeviceName As String
            Dim ActiveFlag As Integer
            Dim Conn As Protocol
            Dim WordGetList, WordGetQuerryList, WordSetList, SixteenBitsGetList, SixteenBitsGetQuerryList, BitSetList As IEnumerable(Of XElement)
            Dim WordGetArray As WordGet()
            Dim WordSetArray As WordSet()
            Dim SixteenBitsGetArray As SixteenBitsGet()
            Dim SixteenBitsGetQuerryArray As GetQuerry()
            Dim BitSetArray As BitSet()
            Dim Type, Name As String
            Dim Address As UInt32

            For d As Integer = 0 To Devices.Count - 1
                DeviceName = Devices(d).@Name
                ActiveFlag = Devices(d).@ActiveFlag

                ' Reset for each device, so a protocol Type other than Tcp or Udp leaves this
                ' device's Conn as Nothing.
                Conn = Nothing
                If Devices(d).<Protocol>.@Type = "Tcp" Then
                    'TCP Client
                    If Devices(d).<Protocol>.<ServerIp>.Value Is Nothing Then MessageBox.Show("[InternalError] ServerIp in <DeviceArray><Device><Protocol>.<ServerIp> not found!") : End
                    If Devices(d).<Protocol>.<ServerPort>.Value Is Nothing Then MessageBox.Show("[InternalError] ServerPort in <DeviceArray><Device><Protocol>.<ServerPort> not found!") : End
                    Dim ServerIp As String = Devices(d).<Protocol>.<ServerIp>.Value
                    Dim ServerPort As Integer = Devices(d).<Protocol>.<ServerPort>.Value
                    ' The protocol class is looked up by its Name attribute in the same namespace
                    ' as Kernel and built through a constructor taking the server address and
                    ' port; IPAddress.Parse throws on a malformed address.
                    Conn = Activator.CreateInstance(System.Type.GetType(Me.GetType().Namespace + "." + Devices(d).<Protocol>.@Name), Net.IPAddress.Parse(ServerIp), ServerPort)
                ElseIf Devices(d).<Protocol>.@Type = "Udp" Then
                    'UDP
                    If Devices(d).<Protocol>.<DestIp>.Value Is Nothing Then MessageBox.Show("[InternalError] DestIp in <DeviceArray><Device><Protocol>.<DestIp> not found!") : End
                    If Devices(d).<Protocol>.<DestPort>.Value Is Nothing Then MessageBox.Show("[InternalError] DestPort in <DeviceArray><Device><Protocol>.<DestPort> not found!") : End
                    If Devices(d).<Protocol>.<RecvPort>.Value Is Nothing Then MessageBox.Show("[InternalError] RecvPort in <DeviceArray><Device><Protocol>.<RecvPort> not found!") : End
                    If Devices(d).<Protocol>.<ClientNodeNo>.Value Is Nothing Then MessageBox.Show("[InternalError] ClientNodeNo in <DeviceArray><Device><Protocol>.<ClientNodeNo> not found!") : End
                    If Devices(d).<Protocol>.<ServerNodeNo>.Value Is Nothing Then MessageBox.Show("[InternalError] ServerNodeNo in <DeviceArray><Device><Protocol>.<ServerNodeNo> not found!") : End
                    Dim DestIp As String = Devices(d).<Protocol>.<DestIp>.Value
                    Dim DestPort As Integer = Devices(d).<Protocol>.<DestPort>.Value
                    Dim RecvPort As Integer = Devices(d).<Protocol>.<RecvPort>.Value
                    Dim ClientNodeNo As Integer = Devices(d).<Protocol>.<ClientNodeNo>.Value
                    Dim ServerNodeNo As Integer = Devices(d).<Protocol>.<ServerNodeNo>.Value
                    ' UDP protocol classes need a constructor taking the destination address,
                    ' destination port, receive port, client node number and server node number,
                    ' in that order.
                    Conn = Activator.CreateInstance(System.Type.GetType(Me.GetType().Namespace + "." + Devices(d).<Protocol>.@Name), System.Net.IPAddress.Parse(DestIp), DestPort, RecvPort, ClientNodeNo, ServerNodeNo)
                End If

                ' Every array below is re-dimensioned inside the device loop, so each PLC receives
                ' its own new arrays; moving a ReDim out of the loop would make devices share one
                ' array.
                WordGetList = From item In Devices(d).<WordGetArray>.<WordGet> Select item
                ReDim WordGetArray(WordGetList.Count - 1)
                For w As Integer = 0 To WordGetList.Count - 1
                    Type = WordGetList(w).@Type
                    ' Address is UInt32, so a negative or oversized attribute value throws during
                    ' the implicit conversion.
                    Address = WordGetList(w).@Address
                    Name = WordGetList(w).@Name
                    Tag = WordGetList(w).@Tag
                    WordGetArray(w) = New WordGet(Type, Address, Name, Tag)
                Next

                ' The class field WordGetQuerryArray is reassigned for each device; after the loop
                ' it holds only the last device's array.
                WordGetQuerryList = From item In Devices(d).<WordGetQuerryArray>.<WordGetQuerry> Select item
                ReDim WordGetQuerryArray(WordGetQuerryList.Count - 1)
                Dim StartAddress, Count As Integer
                Dim GetItem As IEnumerable(Of XElement)
                Dim NumArray As Integer()
                For wq As Integer = 0 To WordGetQuerryList.Count - 1
                    Type = WordGetQuerryList(wq).@Type
                    StartAddress = WordGetQuerryList(wq).@StartAddress
                    Count = WordGetQuerryList(wq).@Count
                    ' Each GetItem contributes its Num attribute, kept in XML order.
                    GetItem = From item In (WordGetQuerryList(wq).<GetItem>) Select item
                    ReDim NumArray(GetItem.Count - 1)
                    For g As Integer = 0 To GetItem.Count - 1
                        NumArray(g) = GetItem(g).@Num
                    Next
                    WordGetQuerryArray(wq) = New GetQuerry(Type, StartAddress, Count, NumArray)
                Next

                WordSetList = From item In Devices(d).<WordSetArray>.<WordSet> Select item
                ReDim WordSetArray(WordSetList.Count - 1)
                Dim Format, Unit As String
                Dim ws_Address As Integer
                For w As Integer = 0 To WordSetList.Count - 1
                    Name = WordSetList(w).@Name
                    Tag = WordSetList(w).@Tag
                    Type = WordSetList(w).@Type
                    ws_Address = WordSetList(w).@Address
                    Format = WordSetList(w).@Format
                    Unit = WordSetList(w).@Unit
                    WordSetArray(w) = New WordSet(Name, Tag, Type, ws_Address, Format, Unit)
                Next

                ' Each SixteenBitsGet groups the BitGet entries of one word address; BitGetArray
                ' is recreated per group so groups do not share bits.
                SixteenBitsGetList = From item In Devices(d).<SixteenBitsGetArray>.<SixteenBitsGet> Select item
                ReDim SixteenBitsGetArray(SixteenBitsGetList.Count - 1)
                Dim BitGetArray As BitGet()
                Dim BitGetList As IEnumerable(Of XElement)
                Dim BitNum As Integer
                For sx As Integer = 0 To SixteenBitsGetList.Count - 1
                    Type = SixteenBitsGetList(sx).@Type
                    Address = SixteenBitsGetList(sx).@Address
                    BitGetList = From item In SixteenBitsGetList(sx).<BitGet> Select item
                    ReDim BitGetArray(BitGetList.Count - 1)
                    For bg As Integer = 0 To BitGetList.Count - 1
                        BitNum = BitGetList(bg).@BitNum
                        Name = BitGetList(bg).@Name
                        Tag = BitGetList(bg).@Tag
                        BitGetArray(bg) = New BitGet(BitNum, Name, Tag)
                    Next
                    SixteenBitsGetArray(sx) = New SixteenBitsGet(Type, Address, BitGetArray)
                Next

                SixteenBitsGetQuerryList = From item In Devices(d).<SixteenBitsGetQuerryArray>.<SixteenBitsGetQuerry> Select item
                ReDim SixteenBitsGetQuerryArray(SixteenBitsGetQuerryList.Count - 1)
                Dim sxq_Type As String
                Dim sxq_StartAddress, sxq_Count As Integer
                Dim sxq_GetItem As IEnumerable(Of XElement)
                Dim sxq_NumArray As Integer()
                For sxq As Integer = 0 To SixteenBitsGetQuerryList.Count - 1
                    sxq_Type = SixteenBitsGetQuerryList(sxq).@Type
                    sxq_StartAddress = SixteenBitsGetQuerryList(sxq).@StartAddress
                    sxq_Count = SixteenBitsGetQuerryList(sxq).@Count
                    sxq_GetItem = From item In (SixteenBitsGetQuerryList(sxq).<GetItem>) Select item
                    ReDim sxq_NumArray(sxq_GetItem.Count - 1)
                    For q As Integer = 0 To sxq_GetItem.Count - 1
                        sxq_NumArray(q) = sxq_GetItem(q).@Num
                    Next
                    SixteenBitsGetQuerryArray(sxq) = New GetQuerry(sxq_Type, sxq_StartAddress, sxq_Count, sxq_NumArray)
                Next

                BitSetList = From item In Devices(d).<BitSetArray>.<BitSet> Select item
                ReDim BitSetArray(BitSetList.Count - 1)
                Dim BitNumSet, bt_Address As Integer
                For bs As Integer = 0 To BitSetList.Count - 1
                    Name = BitSetList(bs).@Name
                    Tag = BitSetList(bs).@Tag
                    Type = BitSetList(bs).@Type
                    bt_Address = BitSetList(bs).@Address
                    BitNumSet = BitSetList(bs).@BitNum
                    BitSetArray(bs) = New BitSet(Name, Tag, Type, bt_Address, BitNumSet)
                Next

                ' All per-device arrays are handed to the PLC object in the order its constructor
                ' expects.
                PlcArray(d) = New PLC(DeviceName, ActiveFlag, Conn, WordGetArray, WordGetQuerryArray, WordSetArray, SixteenBitsGetArray, SixteenBitsGetQuerryArray, BitSetArray)

                ' Only devices with ActiveFlag 1 connect now; the others keep an unconnected Conn.
                If PlcArray(d).ActiveFlag = 1 Then PlcArray(d).Conn.Connect()
            Next

            ' Real data is parsed after all devices because its WordGet arguments are resolved by
            ' searching PlcArray.
            Dim rds = From item In x.<SystemRoot>.<RealDataArray>.<RealData> Select item
            ReDim RealDataArray(rds.Count - 1)
            Dim Name_Rd, Tag_rd, Unit_rd As String
            Dim GraphItemNum As Integer
            Dim Calculations As IEnumerable(Of XElement)
            Dim UnknownValue As Double
            Dim Calc_D As CalcDelegate
            Dim Arguments As IEnumerable(Of XElement)
            Dim Args() As Argument
            For r As Integer = 0 To rds.Count - 1
                Name_Rd = rds(r).@Name
                Tag_rd = rds(r).@Tag
                Unit_rd = rds(r).@Unit

                UnknownValue = rds(r).@UnknownValue
                GraphItemNum = rds(r).@GraphItemNum
                Calculations = From item In rds(r).<Calculation> Select item

                Calc_D = Nothing
                Try
                    ' Only the first Calculation element names the delegate, which is bound to the
                    ' method of that name on Me.Delegates; a signature that does not fit
                    ' CalcDelegate raises ArgumentException and ends the program.
                    Calc_D = System.Delegate.CreateDelegate(GetType(calteza.CalcDelegate), Me.Delegates, Me.Delegates.GetType().GetMethod(Calculations(0).@CalcDelegate))
                Catch ex As ArgumentException
                    MessageBox.Show("[InternalError] Argument mismatch CalcDelegate=" + Calculations(0).@CalcDelegate + " in <RealData><Calculation>") : End
                End Try

                ' Arguments are gathered from every Calculation element of this RealData, in
                ' document order.
                Arguments = From item In Calculations.<Argument> Select item

                ReDim Args(Arguments.Count - 1)
                Dim a_Tag, a_Type As String
                For a As Integer = 0 To Arguments.Count - 1
                    a_Type = Arguments(a).@Type
                    a_Tag = Arguments(a).@Tag
                    Args(a) = New Argument(a_Type, a_Tag)
                    ' WordGet arguments must resolve to a device and index or the program ends;
                    ' RealData arguments are resolved against RealDataArray, where only earlier
                    ' entries are filled yet, so a RealData can refer only to one defined above it
                    ' in the file.
                    If a_Type = "WordGet" Then
                        SearchWordGet(Args(a))
                        If Args(a).DeviceId = -1 Then MessageBox.Show("[InternalError] WordGet=" + a_Tag + " in <RealData><Calculation><Argument> not found!") : End
                    ElseIf a_Type = "RealData" Then
                        SearchWordItem(Args(a))
                    End If
                Next

                Dim calc1 As New Calculation(Args, Calc_D)

                Dim Displays = From item In rds(r).<DisplayItemArray>.<DisplayItem> Select item
                Dim DispItems(Displays.Count - 1) As DisplayItem
                Dim win As Window
                Dim ui As UIElement
                Dim Show_D As ShowDelegate
                Dim Format As String
                For d As Integer = 0 To Displays.Count - 1
                    ' WindowName must be a window already stored in WindowHashTable, and ItemName
                    ' a named element inside it; a missing element ends the program.
                    win = WindowHashTable(Displays(d).@WindowName)
                    ui = win.FindName(Displays(d).@ItemName)
                    If ui Is Nothing Then MessageBox.Show("[InternalError] ItemName=" + Displays(d).@ItemName + " in <RealData><DisplayItemArray><DisplayItem> not found!") : End
                    ' The show delegate is bound to the named method on Me.Delegates, like the
                    ' calculation delegate.
                    Show_D = System.Delegate.CreateDelegate(GetType(calteza.ShowDelegate), Me.Delegates, Me.Delegates.GetType().GetMethod(Displays(d).@ShowDelegate))
                    Format = Displays(d).@Format
                    DispItems(d) = New DisplayItem(ui, Show_D, Format)
                Next

                Dim DataSets = From item In rds(r).<DataSetItemArray>.<DataSetItem> Select item
                Dim item_dataSet(DataSets.Count - 1) As DataSetItem
                Dim DataSet As System.Data.DataSet
                Dim DataTable As System.Data.DataTable
                Dim Row, Col As Integer
                For s As Integer = 0 To DataSets.Count - 1
                    Try
                        ' The data set is a resource of the main window; an unknown key raises
                        ' ResourceReferenceKeyNotFoundException, caught below to end the program.
                        DataSet = DirectCast(WindowHashTable("MainWindow"), MainWindow).FindResource(DataSets(s).@DataSetName)
                        DataTable = DataSet.Tables(DataSets(s).@TableName)
                        If DataTable Is Nothing Then MessageBox.Show("[InternalError] TableName=" + DataSets(s).@TableName + " in <RealData><DataSetItemArray><DataSetItem> not found!") : End
                        ' IndexOf returns -1 for an unknown column name, and that -1 is stored as
                        ' Col; Row must be a numeric string for Convert.ToInt32.
                        Col = DataTable.Columns.IndexOf(DataSets(s).@Col)
                        Row = Convert.ToInt32(DataSets(s).@Row)
                        item_dataSet(s) = New DataSetItem(DataSet, DataTable, Col, Row)
                    Catch ex As System.Windows.ResourceReferenceKeyNotFoundException
                        MessageBox.Show("[InternalError] DataSetName=" + DataSets(s).@DataSetName + " in <RealData><DataSetItemArray><DataSetItem> not found!") : End
                    End Try
                Next

                RealDataArray(r) = New RealData(GraphItemNum, Name_Rd, Tag_rd, calc1, DispItems, item_dataSet, Unit_rd, UnknownValue)
            Next

            ' Logical items come last because each BitItem is resolved by SearchBitGet over the
            ' completed PlcArray.
            Dim Booleans = From item In x.<SystemRoot>.<LogicalItemArray>.<LogicalItem> Select item
            ReDim LogicalItemArray(Booleans.Count - 1)
            Dim BitItems, States As IEnumerable(Of XElement)
            Dim BitItemArray As BitItem()
            Dim BitArrayId As BitArrayId
            Dim StateArray As State()
            Dim changed_D As ChangedDelegate
            Dim initial, id, Value As Integer
            Dim BitConditions As IEnumerable(Of XElement)
            Dim BitConditionArray As Integer()

            For b As Integer = 0 To Booleans.Count - 1
                BitItems = From item In Booleans(b).<BitItemArray>.<BitItem> Select item
                ReDim BitItemArray(BitItems.Count - 1)
                For bs As Integer = 0 To BitItems.Count - 1
                    id = BitItems(bs).@id
                    Type = BitItems(bs).@Type
                    Tag = BitItems(bs).@Tag
                    BitItemArray(bs) = New BitItem(id, Type, Tag)
                    ' Each bit item is located to a device, a SixteenBitsGet group and a bit; an
                    ' unknown tag ends the program.
                    BitArrayId = SearchBitGet(BitItemArray(bs).Tag)
                    If BitArrayId Is Nothing Then
                        MessageBox.Show("[InternalError] BitGet=" + BitItemArray(bs).Tag + " not found!") : End
                    Else
                        BitItemArray(bs).BitArrayId = BitArrayId
                    End If

                Next

                States = From item In Booleans(b).<StateArray>.<State> Select item
                ReDim StateArray(States.Count - 1)
                For s As Integer = 0 To States.Count - 1
                    Name = States(s).@Name
                    Tag = States(s).@Tag
                    Try
                        ' GetMethod returns Nothing for an unknown method name, which makes
                        ' CreateDelegate throw the ArgumentNullException caught here.
                        changed_D = System.Delegate.CreateDelegate(GetType(ChangedDelegate), Me.Delegates, GetType(Delegates).GetMethod(States(s).@ChangedDelegate))
                    Catch ex As ArgumentNullException
                        MessageBox.Show("[ArgumentNullException] " + States(s).@ChangedDelegate + " in <LogicalItem><BitItemArray><BitItem> not defined!") : End
                    End Try
                    ' A State without an Initial attribute gets -1.
                    initial = If(States(s).@Initial Is Nothing, -1, CInt(States(s).@Initial))

                    BitConditions = From item In (States(s).<BitCondition>) Select item
                    ' One slot per bit item of this logical item, each starting at -1; every
                    ' BitCondition writes its Value into the slot given by its id. With three bit
                    ' items and conditions id=0 Value=1 and id=2 Value=0 the array is {1, -1, 0};
                    ' an id of 3 raises IndexOutOfRangeException and ends the program.
                    ReDim BitConditionArray(BitItems.Count - 1)
                    For i As Integer = 0 To BitConditionArray.Count - 1 : BitConditionArray(i) = -1 : Next
                    For b2 As Integer = 0 To BitConditions.Count - 1
                        id = BitConditions(b2).@id
                        Value = BitConditions(b2).@Value
                        Try
                            BitConditionArray(id) = Value
                        Catch ex As IndexOutOfRangeException
                            MessageBox.Show("[IndexOutOfRangeException] <LogicalItem><StateArray><State=" + Name + "><BitCondition> id=" + id.ToString + " value=" + Value.ToString) : End
                        End Try
                    Next

                    StateArray(s) = New State(Name, Tag, changed_D, initial, BitConditionArray)
                Next

                LogicalItemArray(b) = New LogicalItem(BitItemArray, StateArray)
            Next
        Else
            MessageBox.Show("System.xml not found") : End
        End If
    End Sub

    ''' <summary>
    ''' Scans every BitGet of every group on every device for Tag and returns its three indexes, or
    ''' Nothing when absent. Exit For leaves only the innermost loop, so a match in a later group or
    ''' device replaces an earlier one.
    ''' </summary>
    Public Function SearchBitGet(Tag As String) As BitArrayId
        Dim ID As BitArrayId = Nothing
        For DeviceID As Integer = 0 To PlcArray.GetLength(0) - 1
            For SixteenBitsGetID As Integer = 0 To PlcArray(DeviceID).SixteenBitsGetArray.GetLength(0) - 1
                For BitGetID As Integer = 0 To PlcArray(DeviceID).SixteenBitsGetArray(SixteenBitsGetID).BitGetArray.GetLength(0) - 1
                    If PlcArray(DeviceID).SixteenBitsGetArray(SixteenBitsGetID).BitGetArray(BitGetID).Tag = Tag Then
                        ID = New BitArrayId(DeviceID, SixteenBitsGetID, BitGetID) : Exit For
                    End If
                Next
            Next
        Next
        Return ID
    End Function

    ''' <summary>
    ''' Stores the device index and WordGet index of the WordGet whose tag matches; with no match
    ''' Argument is left unchanged, and ReadXML treats a DeviceId of -1 as not found. Exit For
    ''' leaves only the WordGet loop, so a match on a later device overwrites one on an earlier
    ''' device.
    ''' </summary>
    Public Sub SearchWordGet(ByRef Argument As Argument)
        For DeviceID As Integer = 0 To PlcArray.GetLength(0) - 1
            For WordGetID As Integer = 0 To PlcArray(DeviceID).WordGetArray.GetLength(0) - 1
                If PlcArray(DeviceID).WordGetArray(WordGetID).Tag = Argument.Tag Then
                    Argument.DeviceId = DeviceID
                    Argument.Id = WordGetID
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets Argument.Id to the first filled RealDataArray slot with a matching tag; Nothing slots,
    ''' which during ReadXML are the current and later entries, are skipped, and a miss leaves Id
    ''' unchanged.
    ''' </summary>
    Public Sub SearchWordItem(ByRef Argument As Argument)
        For r As Integer = 0 To RealDataArray.GetLength(0) - 1
            If RealDataArray(r) Is Nothing Then Continue For
            If RealDataArray(r).Tag = Argument.Tag Then Argument.Id = r : Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' Writes one 16-bit value to the WordSet point with this tag and logs the result; returns 0 on
    ''' success and -1 when the tag is unknown or the write returns a nonzero code. Ret and Format
    ''' come from the last matching point written.
    ''' </summary>
    Public Function SetWord(Tag As String, value As UInt16, LogFlag As Boolean) As Integer
        Dim TagFlag As Integer = -1
        Dim Format As String = Nothing
        Dim Ret As Integer
        For DeviceID As Integer = 0 To PlcArray.GetLength(0) - 1
            For WordSetID As Integer = 0 To PlcArray(DeviceID).WordSetArray.GetLength(0) - 1
                If PlcArray(DeviceID).WordSetArray(WordSetID).Tag = Tag Then
                    TagFlag = 0
                    ' The device lock is held only for the write call itself.
                    SyncLock Resource(DeviceID)
                        Ret = PlcArray(DeviceID).Conn.WriteWords(PlcArray(DeviceID).WordSetArray(WordSetID).Type, PlcArray(DeviceID).WordSetArray(WordSetID).Address, 1, {value})
                    End SyncLock
                    ' A nonzero Ret is a device error code, shown in hexadecimal next to the
                    ' connection's error text.
                    If Not (Ret = 0) Then MessageBox.Show("[Kernel.SetWord] Error: " + PlcArray(DeviceID).Conn.GetError() + ":" + Ret.ToString("X"))
                    Format = PlcArray(DeviceID).WordSetArray(WordSetID).Format
                    Exit For
                End If
            Next
        Next

        If TagFlag = -1 Then
            MessageBox.Show("[Kernel.SetWord] Error: Tag not found.(" + Tag + ")")
            AddMsg("[Kernel.SetWord] Error: TagName not found.(" + Tag + ")", LogFlag)
            Return -1
        Else
            If Not (Ret = 0) Then
                MessageBox.Show("[Kernel.SetWord] Error: Set failed.(" + Tag + ")")
                AddMsg("[Kernel.SetWord] Error: Set Failed.(" + Tag + ")", LogFlag)
                Return -1
            Else
                ' Format is the point's own Format attribute, used to render value in the log.
                AddMsg("[Kernel.SetWord] " + Tag + "=" + value.ToString(Format), LogFlag) : Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes value to consecutive WordSet points in a single WriteWords call. The tags after
    ''' Tag(0) must name the next entries of the same device's WordSetArray, in order, with the same
    ''' Type and addresses rising by one. Example: Tag {A, B, C} matching entries 4, 5 and 6 at
    ''' addresses 100, 101 and 102 writes three words from 100; if entry 6 sits at 103, OFlag turns
    ''' False, nothing is written and -1 is returned.
    ''' </summary>
    Public Function SetWords(Tag() As String, value() As UInt16, LogFlag As Boolean) As Integer
        Dim TagFlag As Boolean = False
        Dim OFlag As Boolean = True
        Dim Ret As Integer
        For DeviceID As Integer = 0 To PlcArray.GetLength(0) - 1
            For WordSetID As Integer = 0 To PlcArray(DeviceID).WordSetArray.GetLength(0) - 1
                If PlcArray(DeviceID).WordSetArray(WordSetID).Tag = Tag(0) Then
                    TagFlag = True
                    ' A run that would go past the last WordSetArray entry clears OFlag and stops
                    ' the check.
                    For i As Integer = 1 To Tag.GetLength(0) - 1
                        If WordSetID + i > PlcArray(DeviceID).WordSetArray.GetLength(0) - 1 Then OFlag = False : Exit For
                        If Not (PlcArray(DeviceID).WordSetArray(WordSetID + i).Tag = Tag(i)) Or Not (PlcArray(DeviceID).WordSetArray(WordSetID).Type = PlcArray(DeviceID).WordSetArray(WordSetID + i).Type) Or Not (PlcArray(DeviceID).WordSetArray(WordSetID).Address + i = PlcArray(DeviceID).WordSetArray(WordSetID + i).Address) Then OFlag = False : Exit For
                    Next
                    If TagFlag And OFlag Then
                        SyncLock Resource(DeviceID)
                            ' The count is the number of tags, so value should hold at least that
                            ' many words.
                            Ret = PlcArray(DeviceID).Conn.WriteWords(PlcArray(DeviceID).WordSetArray(WordSetID).Type, PlcArray(DeviceID).WordSetArray(WordSetID).Address, Tag.GetLength(0), value)
                        End SyncLock
                        If Not (Ret = 0) Then MessageBox.Show("[Kernel.SetWord] Error: " + PlcArray(DeviceID).Conn.GetError() + ":" + Ret.ToString("X"))
                    End If
                    ' Leaves the WordSet loop after the entry matching Tag(0); the device loop
                    ' keeps going.
                    Exit For
                End If
            Next
        Next

        ' Checked in order: unknown first tag, then a broken run, then a failed write; 0 is
        ' returned only when all three pass.
        If TagFlag = False Then
            MessageBox.Show("[Kernel.SetWords] Error: Tag not found.(" + Tag(0) + ")")
            AddMsg("[Kernel.SetWords] Error: TagName not found.(" + Tag(0) + ")", LogFlag)
            Return -1
        Else
            If OFlag = False Then
                MessageBox.Show("[Kernel.SetWords] Error: Tag not match.(" + Tag(0) + "and the other" + (Tag.GetLength(0) - 1).ToString() + ")")
                AddMsg("[Kernel.SetWords] Error: TagName not match.(" + Tag(0) + "and the other" + (Tag.GetLength(0) - 1).ToString() + ")", LogFlag)
                Return -1
            Else
                If Not (Ret = 0) Then
                    MessageBox.Show("[Kernel.SetWords] Error: Set failed.(" + Tag(0) + "and the other" + (Tag.GetLength(0) - 1).ToString() + ")")
                    AddMsg("[Kernel.SetWords] Error: Set Failed.(" + Tag(0) + "and the other " + (Tag.GetLength(0) - 1).ToString() + "items)", LogFlag)
                    Return -1
                Else
                    AddMsg("[Kernel.SetWord] " + Tag(0) + "and the other " + (Tag.GetLength(0) - 1).ToString() + "items", LogFlag) : Return 0
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Works like the array form, but only the first point is named: the run length is value's
    ''' length, and the following entries need only share Type and have consecutive addresses, with
    ''' their tags not checked.
    ''' </summary>
    Public Function SetWords(Tag As String, value() As UInt16, LogFlag As Boolean) As Integer
        Dim TagFlag As Boolean = False
        Dim OFlag As Boolean = True
        Dim Ret As Integer
        For DeviceID As Integer = 0 To PlcArray.GetLength(0) - 1
            For WordSetID As Integer = 0 To PlcArray(DeviceID).WordSetArray.GetLength(0) - 1
                If PlcArray(DeviceID).WordSetArray(WordSetID).Tag = Tag Then
                    TagFlag = True
                    For i As Integer = 1 To value.GetLength(0) - 1
                        If WordSetID + i > PlcArray(DeviceID).WordSetArray.GetLength(0) - 1 Then OFlag = False : Exit For
                        If Not (PlcArray(DeviceID).WordSetArray(WordSetID).Type = PlcArray(DeviceID).WordSetArray(WordSetID + i).Type) Or Not (PlcArray(DeviceID).WordSetArray(WordSetID).Address + i = PlcArray(DeviceID).WordSetArray(WordSetID + i).Address) Then OFlag = False : Exit For
                    Next
                    If TagFlag And OFlag Then
                        SyncLock Resource(DeviceID)
                            Ret = PlcArray(DeviceID).Conn.WriteWords(PlcArray(DeviceID).WordSetArray(WordSetID).Type, PlcArray(DeviceID).WordSetArray(WordSetID).Address, value.GetLength(0), value)
                        End SyncLock
                        If Not (Ret = 0) Then MessageBox.Show("[Kernel.SetWord] Error: " + PlcArray(DeviceID).Conn.GetError() + ":" + Ret.ToString("X"))
                    End If
                    Exit For
                End If
            Next
        Next

        If TagFlag = False Then
            MessageBox.Show("[Kernel.SetWords] Error: Tag not found.(" + Tag + ")")
            AddMsg("[Kernel.SetWords] Error: TagName not found.(" + Tag + ")", LogFlag)
            Return -1
        Else
            If OFlag = False Then
                MessageBox.Show("[Kernel.SetWords] Error: Tag not match.(" + Tag + "and the other" + (value.GetLength(0) - 1).ToString() + ")")
                AddMsg("[Kernel.SetWords] Error: TagName not match.(" + Tag + "and the other" + (value.GetLength(0) - 1).ToString() + ")", LogFlag)
                Return -1
            Else
                If Not (Ret = 0) Then
                    MessageBox.Show("[Kernel.SetWords] Error: Set failed.(" + Tag + "and the other" + (value.GetLength(0) - 1).ToString() + ")")
                    AddMsg("[Kernel.SetWords] Error: Set Failed.(" + Tag + "and the other " + (value.GetLength(0) - 1).ToString() + "items)", LogFlag)
                    Return -1
                Else
                    AddMsg("[Kernel.SetWord] " + Tag + "and the other " + (value.GetLength(0) - 1).ToString() + "items", LogFlag) : Return 0
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes value to the bit of each BitSet point named in TargetArray, one target at a time,
    ''' stopping with -1 at the first unknown tag or failed write. Returns 0 only after the last
    ''' target succeeds, so an empty TargetArray returns -1.
    ''' </summary>
    Public Function SetBit(TargetArray() As String, value As UInt16, LogFlag As Boolean) As Integer
        Dim Ret As Integer
        For Id As Integer = 0 To TargetArray.GetLength(0) - 1
            ' Reset for each target, so every tag must be found on its own.
            Dim TagFlag As Integer = -1
            For DeviceID As Integer = 0 To PlcArray.GetLength(0) - 1
                For BitSetID As Integer = 0 To PlcArray(DeviceID).BitSetArray.GetLength(0) - 1
                    If TargetArray(Id) = PlcArray(DeviceID).BitSetArray(BitSetID).Tag Then
                        TagFlag = 0
                        ' Convert.ToInt16 throws OverflowException for an address outside the
                        ' Int16 range.
                        Dim Address As Integer = Convert.ToInt16(PlcArray(DeviceID).BitSetArray(BitSetID).Address)
                        SyncLock Resource(DeviceID)
                            Ret = PlcArray(DeviceID).Conn.WriteBits(PlcArray(DeviceID).BitSetArray(BitSetID).Type, Address, PlcArray(DeviceID).BitSetArray(BitSetID).BitNum, value)
                        End SyncLock
                        If Not (Ret = 0) Then MessageBox.Show("[Kernel.SetBit] Error: " + PlcArray(DeviceID).Conn.GetError() + ":" + Ret.ToString("X"))
                        Exit For
                    End If
                Next
            Next

            If TagFlag = -1 Then
                MessageBox.Show("[Kernel.SetBit] Error: TagName not found.(" + TargetArray(Id) + ")")
                AddMsg("[Kernel.SetBit] Error: TagName not found.(" + TargetArray(Id) + ")", LogFlag)
                Return -1
            Else
                If Ret = 0 Then
                    AddMsg("[Kernel.SetBit] " + TargetArray(Id) + "=" + value.ToString, LogFlag)
                    ' Success on a target before the last lets the loop continue to the next one.
                    If Id = TargetArray.GetLength(0) - 1 Then Return 0
                Else
                    MessageBox.Show("[Kernel.SetBit] Error: Set Bit Failed.(" + TargetArray(Id) + ")")
                    AddMsg("[Kernel.SetBit] Error: Set Bit Failed.(" + TargetArray(Id) + ")", LogFlag)
                    Return -1
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns the index of the first RealData with this tag, or -1; every slot must be filled, so
    ''' call it only after ReadXML has finished.
    ''' </summary>
    Public Function SearchRealData(Tag As String) As Integer
        For i As Integer = 0 To RealDataArray.GetLength(0) - 1
            If RealDataArray(i).Tag = Tag Then
                Return i
            End If
        Next

        Return -1
    End Function
End Class
