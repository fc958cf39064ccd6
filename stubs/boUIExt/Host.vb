' Stand-in for the host's UI API and for the host itself: the application with its forms, forms
' built from layout XML with the add-on's FormExt classes attached, and the events the host
' raises to them (before pass, then after pass unless a handler cancelled).
Imports System.Reflection

''' <summary>Nothing in it is required: the add-on imports it.</summary>
Public Module Extensions
End Module

Public Class UIException
    Inherits Exception

    Public Sub New(ByVal lsMessage As String)
        MyBase.New(lsMessage)
    End Sub

    Public Sub New(ByVal lsModule As String, ByVal lsCode As String, ByVal lsMessage As String, ParamArray laParams() As String)
        MyBase.New(Application.Format(lsMessage, laParams))
    End Sub
End Class

Public Class Application
    Private Shared ioCurrent As Application
    Public ReadOnly Property Forms As Forms
    ''' <summary>Where the host shows what the user would see.</summary>
    Public Property Out As IO.TextWriter = Console.Out
    ''' <summary>The user's answers to the next message boxes; without one the default button is taken.</summary>
    Public ReadOnly Property Answers As New Queue(Of Integer)
    Public Property ActiveForm As Form
    Friend ReadOnly AddOns As New List(Of Assembly)

    ''' <summary>Starts the host with the add-ons' assemblies and opens the main window, form 169.</summary>
    Public Sub New(ParamArray laAddOns() As Assembly)
        AddOns.AddRange(laAddOns)
        ioCurrent = Me
        Forms = New Forms(Me)
        Forms.AddEx(New FormCreationParams With {.FormType = "169", .XmlData =
            "<Application><forms><action type=""add""><form uid=""169"" FormType=""169"" title=""Main window""><datasources>" &
            "<userdatasources><action type=""add""><datasource uid=""SYS_91"" type=""9"" size=""254""/></action></userdatasources>" &
            "</datasources></form></action></forms></Application>"})
    End Sub

    Public Shared ReadOnly Property Current As Application
        Get
            Return ioCurrent
        End Get
    End Property

    ''' <summary>
    ''' The type argument is ignored and a new FormCreationParams is always returned, whereas the
    ''' real application creates an object of the type asked for.
    ''' </summary>
    Public Function CreateObject(ByVal liType As BoCreatableObjectType) As Object
        Return New FormCreationParams()
    End Function

    ''' <summary>
    ''' The status bar is only a text line on Out. For example, smt_Error gives "status error: " and
    ''' then the message, since Substring(4) of "smt_Error" is "Error". No display time applies,
    ''' whereas the real host shows the message in its status bar.
    ''' </summary>
    Friend Sub Status(ByVal lsMessage As String, ByVal liType As BoStatusBarMessageType)
        Out.WriteLine("status " & liType.ToString().Substring(4).ToLower() & ": " & lsMessage)
    End Sub

    Friend Sub Note(ByVal lsText As String)
        Out.WriteLine("host: " & lsText)
    End Sub

    ''' <summary>
    ''' No dialog opens, unlike the real host, which waits for the user to press a button. The next
    ''' queued answer is taken at once, or the default button when the queue is empty, and it is
    ''' written to Out with the non-empty button captions.
    ''' </summary>
    Friend Function Ask(ByVal lsMessage As String, ByVal liDefault As Integer, ByVal laButtons() As String) As Integer
        Dim liAnswer As Integer = If(Answers.Count > 0, Answers.Dequeue(), liDefault)
        Out.WriteLine("message box: " & lsMessage & " [" & String.Join("/", laButtons.Where(Function(b) Not String.IsNullOrEmpty(b))) & "] -> " & liAnswer)
        Return liAnswer
    End Function

    ''' <summary>An exception from an event handler: its message goes to the status bar; an empty UIException is silent.</summary>
    Friend Sub Report(ByVal ex As Exception)
        If TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
        If TypeOf ex Is UIException AndAlso String.IsNullOrEmpty(ex.Message) Then Return
        Status(If(TypeOf ex Is UIException OrElse ex.GetType() Is GetType(Exception), "", ex.GetType().Name & ": ") & ex.Message, BoStatusBarMessageType.smt_Error)
        If Environment.GetEnvironmentVariable("B3060_TRACE") = "1" Then Out.WriteLine(ex.ToString())
    End Sub

    Friend Shared Function Format(ByVal lsMessage As String, ByVal laParams() As String) As String
        If laParams IsNot Nothing Then
            For i As Integer = laParams.Length - 1 To 0 Step -1
                lsMessage = lsMessage.Replace("%" & i, laParams(i))
            Next
        End If
        Return lsMessage
    End Function

    ''' <summary>The layout a FormType carries in an add-on, or Nothing.</summary>
    Friend Function Layout(ByVal lsFormType As String) As String
        For Each loAsm In AddOns
            Dim lsName As String = loAsm.GetManifestResourceNames().FirstOrDefault(Function(n) n = lsFormType & ".xml" OrElse n.EndsWith("." & lsFormType & ".xml"))
            If lsName IsNot Nothing Then
                Using loReader As New IO.StreamReader(loAsm.GetManifestResourceStream(lsName))
                    Return loReader.ReadToEnd()
                End Using
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The FormExt classes of a form: the one named like its FormType, then those that have no layout of their own.</summary>
    Friend Function ExtTypes(ByVal lsFormType As String) As List(Of Type)
        Dim loAll = AddOns.SelectMany(Function(a) a.GetTypes()).Where(Function(t) t.IsSubclassOf(GetType(FormExt)) AndAlso Not t.IsAbstract).ToList()
        Return loAll.Where(Function(t) t.Name = lsFormType).Concat(
            loAll.Where(Function(t) t.Name <> lsFormType AndAlso Layout(t.Name) Is Nothing).OrderBy(Function(t) t.Name)).ToList()
    End Function
End Class

Public Class FormParam
    Public Property Value As Object
End Class

Public Class FormParams
    Private ReadOnly ioParams As New Dictionary(Of String, FormParam)

    Public Sub Add(ByVal lsName As String, ByVal loValue As Object, ByVal liPermission As BoParamPermission)
        ioParams(lsName) = New FormParam With {.Value = loValue}
    End Sub

    Public Function Contains(ByVal lsName As String) As Boolean
        Return ioParams.ContainsKey(lsName)
    End Function

    Default Public ReadOnly Property Item(ByVal lsName As String) As FormParam
        Get
            Return ioParams(lsName)
        End Get
    End Property
End Class

Public Class FormCreationParams
    Public Property FormType As String
    Public Property UniqueID As String
    Public Property Modal As Boolean
    Public Property XmlData As String
    Public ReadOnly Property Params As New FormParams
End Class

Public Class Forms
    Inherits HostList(Of Form)
    Private ReadOnly ioApp As Application
    Private iiCount As Integer

    Friend Sub New(ByVal loApp As Application)
        ioApp = loApp
    End Sub

    Default Public ReadOnly Property Item(ByVal lsUid As String) As Form
        Get
            Dim loForm As Form = List.FirstOrDefault(Function(f) f.UniqueID = lsUid)
            If loForm Is Nothing Then Throw New Exception("Form " & lsUid & " is not open")
            Return loForm
        End Get
    End Property

    ''' <summary>The liCount-th open form of a type.</summary>
    Public Function GetForm(ByVal lsType As String, ByVal liCount As Integer) As Form
        Return List.Where(Function(f) f.TypeEx = lsType).ElementAt(liCount - 1)
    End Function

    ''' <summary>
    ''' Opens a form: the layout is XmlData or the add-on's layout of the FormType; its FormExt
    ''' classes get On_Form_Create before (XmlData may change) and after the layout is read.
    ''' </summary>
    Public Function AddEx(ByVal loFcp As FormCreationParams) As Form
        If String.IsNullOrEmpty(loFcp.XmlData) Then loFcp.XmlData = ioApp.Layout(loFcp.FormType)
        If loFcp.XmlData Is Nothing Then Throw New Exception("No layout for form type " & loFcp.FormType)
        Dim loForm As New Form(ioApp, loFcp, ioApp.ActiveForm)
        For Each loType In ioApp.ExtTypes(loFcp.FormType)
            Dim loExt As FormExt = CType(Activator.CreateInstance(loType), FormExt)
            loExt.Attach(loForm, ioApp)
            loForm.Exts.Add(loExt)
        Next
        For Each loExt In loForm.Exts
            Dim lbBubble As Boolean = True
            loExt.FireCreate(True, loFcp, lbBubble)
            If Not lbBubble Then Throw New UIException("")
        Next
        iiCount += 1
        loForm.Load(loFcp.XmlData, loFcp.UniqueID, Function(u) u IsNot Nothing AndAlso Not List.Any(Function(f) f.UniqueID = u), "F_" & iiCount)
        Dim loPrevious As Form = ioApp.ActiveForm
        List.Add(loForm)
        ioApp.ActiveForm = loForm
        Try
            For Each loExt In loForm.Exts
                Dim lbBubble As Boolean = True
                loExt.FireCreate(False, loFcp, lbBubble)
            Next
        Catch
            List.Remove(loForm)
            ioApp.ActiveForm = loPrevious
            Throw
        End Try
        loForm.Resize()
        If loForm.TypeEx <> "169" Then ioApp.Note("form " & loForm.UniqueID & " (" & loForm.TypeEx & ") opened" & If(loForm.Modal, ", modal", ""))
        Return loForm
    End Function

End Class

Public Class BusinessObject
    Public Property ObjectType As BoObjectType = BoObjectType.NONE
    Public Property MainTable As String = ""
End Class

Public Class UserDataSource
    Public Property ValueEx As String = ""
End Class

Public Class UserDataSources
    Private ReadOnly ioList As New Dictionary(Of String, UserDataSource)(StringComparer.OrdinalIgnoreCase)

    Public Function Item(ByVal lsUid As String) As UserDataSource
        Return ioList(lsUid)
    End Function

    Friend Sub Add(ByVal lsUid As String)
        ioList(lsUid) = New UserDataSource()
    End Sub
End Class

Public Class DBDataSources
    Inherits HostList(Of DBDataSource)

    Default Public ReadOnly Property Item(ByVal lsTable As String) As DBDataSource
        Get
            Dim loDbds As DBDataSource = List.FirstOrDefault(Function(d) String.Equals(d.TableName, lsTable, StringComparison.OrdinalIgnoreCase))
            If loDbds Is Nothing Then Throw New Exception("The form has no DBDataSource " & lsTable)
            Return loDbds
        End Get
    End Property

    Friend Sub Add(ByVal loDbds As DBDataSource)
        List.Add(loDbds)
    End Sub
End Class

Public Class DataTables
    Inherits HostList(Of DataTable)

    Default Public ReadOnly Property Item(ByVal lsUid As String) As DataTable
        Get
            Dim loDt As DataTable = Find(lsUid)
            If loDt Is Nothing Then Throw New Exception("The form has no DataTable " & lsUid)
            Return loDt
        End Get
    End Property

    Public Function Add(ByVal lsUid As String) As DataTable
        Dim loDt As New DataTable(lsUid)
        List.Add(loDt)
        Return loDt
    End Function

    Friend Function Find(ByVal lsUid As String) As DataTable
        Return List.FirstOrDefault(Function(d) String.Equals(d.UniqueID, lsUid, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

Public Class DataSources
    Public ReadOnly Property DBDataSources As New DBDataSources
    Public ReadOnly Property DataTables As New DataTables
    Public ReadOnly Property UserDataSources As New UserDataSources
End Class

Public Class ItemEvent
    Private ibBefore As Boolean = True
    Public ReadOnly Property FormUID As String
    Public ReadOnly Property EventType As BoEventTypes
    Public ReadOnly Property ItemUID As String
    Public ReadOnly Property ColUID As String
    Public ReadOnly Property Row As Integer
    Public ReadOnly Property CharPressed As Integer
    Public ReadOnly Property Modifiers As BoModifiersType
    Public ReadOnly Property ItemChanged As Boolean

    Friend Sub New(ByVal lsFormUid As String, ByVal liType As BoEventTypes, ByVal lsItemUid As String, Optional ByVal lsColUid As String = "",
                   Optional ByVal liRow As Integer = 0, Optional ByVal liChar As Integer = 0,
                   Optional ByVal liModifiers As BoModifiersType = BoModifiersType.mt_None, Optional ByVal lbChanged As Boolean = False)
        FormUID = lsFormUid
        EventType = liType
        ItemUID = lsItemUid
        ColUID = lsColUid
        Row = liRow
        CharPressed = liChar
        Modifiers = liModifiers
        ItemChanged = lbChanged
    End Sub

    Public ReadOnly Property BeforeAction As Boolean
        Get
            Return ibBefore
        End Get
    End Property

    ''' <summary>The same event for the after pass.</summary>
    Friend Function After() As ItemEvent
        Dim loCopy As ItemEvent = CType(MemberwiseClone(), ItemEvent)
        loCopy.ibBefore = False
        Return loCopy
    End Function
End Class

Public Class ChooseFromListEvent
    Inherits ItemEvent

    ''' <summary>How many objects the user chose.</summary>
    Public Property AffectsRowCount As Integer
    ''' <summary>The chosen objects (after pass), or Nothing.</summary>
    Public Property SelectedObjects As DataTable

    Friend Sub New(ByVal lsFormUid As String, ByVal lsItemUid As String, ByVal lsColUid As String, ByVal liRow As Integer)
        MyBase.New(lsFormUid, BoEventTypes.et_CHOOSE_FROM_LIST, lsItemUid, lsColUid, liRow)
    End Sub
End Class

''' <summary>The code of a form (or of every form): the host raises its events and hands it the form.</summary>
Public Class FormExt
    Public Event On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean)
    Public Event On_Form_ModeChange(ByVal BeforeAction As Boolean, ByVal Mode As BoFormMode, ByRef BubbleEvent As Boolean)
    Public Event On_Form_Resize(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_InvokeMethod(ByVal MethodName As String, ByVal Params() As Object, ByRef Result As Object)
    Public Event On_Item_Event(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)

    Private ioForm As Form
    Private ioApp As Application

    Public ReadOnly Property MyForm As Form
        Get
            Return ioForm
        End Get
    End Property

    Public ReadOnly Property MyApplication As Application
        Get
            Return ioApp
        End Get
    End Property

    Friend Sub Attach(ByVal loForm As Form, ByVal loApp As Application)
        ioForm = loForm
        ioApp = loApp
    End Sub

    Public Function GetItem(ByVal lsUid As String) As Item
        Return MyForm.Items.Item(lsUid)
    End Function

    Public Function GetItemSpecific(ByVal lsUid As String) As Object
        Return GetItem(lsUid).Specific
    End Function

    ''' <summary>The form's DataTable, added on first use when the layout has none of that name.</summary>
    Public Function GetDataTable(ByVal lsUid As String) As DataTable
        Return If(MyForm.DataSources.DataTables.Find(lsUid), MyForm.DataSources.DataTables.Add(lsUid))
    End Function

    Public Function GetDBDataSource(ByVal lsTable As String) As DBDataSource
        Return MyForm.DataSources.DBDataSources.Item(lsTable)
    End Function

    ''' <summary>
    ''' liTime is ignored here, so short and medium messages look alike, while the real status bar
    ''' keeps them for different lengths of time.
    ''' </summary>
    Public Sub SetStatusBarMessage(ByVal lsCode As String, ByVal lsMessage As String, ByVal laParams() As String, ByVal liTime As BoMessageTime, ByVal liType As BoStatusBarMessageType)
        MyApplication.Status(Application.Format(lsMessage, laParams), liType)
    End Sub

    ''' <summary>Reports an error in the status bar and returns.</summary>
    Public Sub SetError(ByVal lsCode As String, ByVal lsMessage As String, ByVal laParams() As String)
        MyApplication.Status(Application.Format(lsMessage, laParams), BoStatusBarMessageType.smt_Error)
    End Sub

    ''' <summary>Gives the number of the button the user pressed, 1 for the first.</summary>
    Public Function MessageBox(ByVal lsCode As String, ByVal lsMessage As String, ByVal laParams() As String, ByVal liDefaultBtn As Integer,
                               ByVal lsBtn1 As String, ByVal lsBtn2 As String, ByVal lsBtn3 As String) As Integer
        Return MyApplication.Ask(Application.Format(lsMessage, laParams), liDefaultBtn, {lsBtn1, lsBtn2, lsBtn3})
    End Function

    Friend Sub FireCreate(ByVal lbBefore As Boolean, ByVal loFcp As FormCreationParams, ByRef lbBubble As Boolean)
        RaiseEvent On_Form_Create(lbBefore, loFcp, lbBubble)
    End Sub

    Friend Sub FireModeChange(ByVal lbBefore As Boolean, ByVal liMode As BoFormMode, ByRef lbBubble As Boolean)
        RaiseEvent On_Form_ModeChange(lbBefore, liMode, lbBubble)
    End Sub

    Friend Sub FireResize(ByVal pVal As ItemEvent, ByRef lbBubble As Boolean)
        RaiseEvent On_Form_Resize(MyForm.UniqueID, pVal, lbBubble)
    End Sub

    Friend Sub FireInvoke(ByVal lsMethod As String, ByVal laParams() As Object, ByRef loResult As Object)
        RaiseEvent On_InvokeMethod(lsMethod, laParams, loResult)
    End Sub

    Friend Sub FireItemEvent(ByVal pVal As ItemEvent, ByRef lbBubble As Boolean)
        RaiseEvent On_Item_Event(MyForm.UniqueID, pVal, lbBubble)
    End Sub
End Class

Public Class Items
    Inherits HostList(Of Item)

    Default Public ReadOnly Property Item(ByVal lsUid As String) As Item
        Get
            Dim loItem As Item = List.FirstOrDefault(Function(i) i.UniqueID = lsUid)
            If loItem Is Nothing Then Throw New Exception("The form has no item " & lsUid)
            Return loItem
        End Get
    End Property

    Public Function Exists(ByVal lsUid As String) As Boolean
        Return List.Any(Function(i) i.UniqueID = lsUid)
    End Function

    Friend Sub Add(ByVal loItem As Item)
        List.Add(loItem)
    End Sub
End Class

Public Class Item
    Private ReadOnly ioManaged As New Dictionary(Of Integer, Boolean)
    Private ibEnabled As Boolean
    Friend ReadOnly Form As Form
    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Type As Integer
    Public Property Visible As Boolean
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Specific As Object

    Friend Sub New(ByVal loForm As Form, ByVal loXml As XElement)
        Form = loForm
        UniqueID = loXml.@uid
        Type = CInt(loXml.@type)
        Visible = loXml.@visible <> "0"
        ibEnabled = loXml.@enabled <> "0"
        Left = CInt(If(loXml.@left, "0"))
        Top = CInt(If(loXml.@top, "0"))
        Width = CInt(If(loXml.@width, "0"))
        Height = CInt(If(loXml.@height, "0"))
    End Sub

    ''' <summary>Enabled in the form's current mode, as SetAutoManagedAttribute left it.</summary>
    Public Property Enabled As Boolean
        Get
            Dim lbEnabled As Boolean
            Return If(ioManaged.TryGetValue(Form.ModeBit, lbEnabled), lbEnabled, ibEnabled)
        End Get
        Set(ByVal value As Boolean)
            ioManaged.Remove(Form.ModeBit)
            ibEnabled = value
        End Set
    End Property

    ''' <summary>Editable and enabled, per form mode (liModes: BoAutoFormMode flags summed, -1 for all).</summary>
    Public Sub SetAutoManagedAttribute(ByVal liAttr As BoAutoManagedAttr, ByVal liModes As Integer, ByVal liBehavior As BoModeVisualBehavior)
        For Each liBit As Integer In {1, 2, 4, 8}
            If (liModes And liBit) <> 0 Then ioManaged(liBit) = (liBehavior = BoModeVisualBehavior.mvb_True)
        Next
    End Sub
End Class

Public Class Form
    Friend Delegate Sub Handler(ByRef lbBubble As Boolean)

    Friend ReadOnly App As Application
    Friend ReadOnly Exts As New List(Of FormExt)
    ''' <summary>Choose-from-list uid to the table of its object type.</summary>
    Friend ReadOnly ChooseFromLists As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private iiMode As BoFormMode = BoFormMode.fm_OK_MODE
    Private isUid As String
    Private isType As String
    Public ReadOnly Property Modal As Boolean
    Public ReadOnly Property Params As FormParams
    Public ReadOnly Property Father As Form
    Public ReadOnly Property Items As New Items
    Public ReadOnly Property DataSources As New DataSources
    Public ReadOnly Property BusinessObject As New BusinessObject
    Public Property Width As Integer

    Friend Sub New(ByVal loApp As Application, ByVal loFcp As FormCreationParams, ByVal loFather As Form)
        App = loApp
        isType = loFcp.FormType
        Modal = loFcp.Modal
        Params = loFcp.Params
        Father = loFather
    End Sub

    Public ReadOnly Property UniqueID As String
        Get
            Return isUid
        End Get
    End Property

    Public ReadOnly Property TypeEx As String
        Get
            Return isType
        End Get
    End Property

    ''' <summary>
    ''' This does nothing in this stub, whereas the real form stops redrawing while frozen and
    ''' redraws when unfrozen.
    ''' </summary>
    Public Sub Freeze(ByVal lbFreeze As Boolean)
    End Sub

    Public Property Mode As BoFormMode
        Get
            Return iiMode
        End Get
        Set(ByVal value As BoFormMode)
            If value = iiMode Then Return
            If Not Pass(True, Exts.Select(Function(x) New Handler(Sub(ByRef b As Boolean) x.FireModeChange(True, value, b)))) Then Return
            iiMode = value
            Pass(False, Exts.Select(Function(x) New Handler(Sub(ByRef b As Boolean) x.FireModeChange(False, value, b))))
        End Set
    End Property

    Friend ReadOnly Property ModeBit As Integer
        Get
            Select Case iiMode
                Case BoFormMode.fm_ADD_MODE : Return BoAutoFormMode.afm_Add
                Case BoFormMode.fm_FIND_MODE : Return BoAutoFormMode.afm_Find
                Case BoFormMode.fm_VIEW_MODE : Return BoAutoFormMode.afm_View
                Case Else : Return BoAutoFormMode.afm_Ok
            End Select
        End Get
    End Property

    ''' <summary>Hands the call to every FormExt of the form; Nothing when none of them answers.</summary>
    Public Function InvokeMethod(ByVal lsMethod As String, ParamArray laParams() As Object) As Object
        Dim loResult As Object = Nothing
        For Each loExt In Exts.ToList()
            loExt.FireInvoke(lsMethod, laParams, loResult)
        Next
        Return loResult
    End Function

    ''' <summary>
    ''' One pass of an event over its handlers. In the before pass a handler that clears
    ''' BubbleEvent or throws cancels the action; an exception's message goes to the status bar.
    ''' </summary>
    Friend Function Pass(ByVal lbBefore As Boolean, ByVal loHandlers As IEnumerable(Of Handler)) As Boolean
        For Each loHandler In loHandlers.ToList()
            Dim lbBubble As Boolean = True
            Try
                loHandler(lbBubble)
            Catch ex As Exception
                App.Report(ex)
                lbBubble = False
            End Try
            If lbBefore AndAlso Not lbBubble Then Return False
        Next
        Return True
    End Function

    ''' <summary>An item event to On_Item_Event of every FormExt, then to the item's own event.</summary>
    Friend Function Fire(ByVal pVal As ItemEvent, ByVal loItemHandler As Func(Of ItemEvent, Handler)) As Boolean
        Dim loHandlers = Exts.Select(Function(x) New Handler(Sub(ByRef b As Boolean) x.FireItemEvent(pVal, b))).ToList()
        If loItemHandler IsNot Nothing Then loHandlers.Add(loItemHandler(pVal))
        Return Pass(pVal.BeforeAction, loHandlers)
    End Function

    ''' <summary>Before pass; unless cancelled, the host's own action and the after pass.</summary>
    Friend Function Run(ByVal pVal As ItemEvent, Optional ByVal loItemHandler As Func(Of ItemEvent, Handler) = Nothing, Optional ByVal loAction As Action = Nothing) As Boolean
        If Not Fire(pVal, loItemHandler) Then Return False
        loAction?.Invoke()
        Fire(pVal.After(), loItemHandler)
        Return True
    End Function

    Friend Sub Resize()
        Dim pVal As ItemEvent = New ItemEvent(UniqueID, BoEventTypes.et_CLICK, "").After()
        Pass(False, Exts.Select(Function(x) New Handler(Sub(ByRef b As Boolean) x.FireResize(pVal, b))))
    End Sub

    ' ---- what the user does ----

    ''' <summary>A click on a button: button 1 adds or updates in Add/Update mode and closes the form in OK/View mode.</summary>
    Public Sub Click(ByVal lsItemUid As String)
        Dim loItem As Item = Items.Item(lsItemUid)
        If Not loItem.Visible OrElse Not loItem.Enabled Then
            App.Note(lsItemUid & " is not enabled")
            Return
        End If
        If Not Run(New ItemEvent(UniqueID, BoEventTypes.et_CLICK, lsItemUid)) Then Return
        If TypeOf loItem.Specific Is IPressable Then Press(loItem)
    End Sub

    Friend Sub Press(ByVal loItem As Item)
        Dim lbClose As Boolean = False
        Dim loButton As IPressable = CType(loItem.Specific, IPressable)
        Run(New ItemEvent(UniqueID, BoEventTypes.et_ITEM_PRESSED, loItem.UniqueID), Function(e) New Handler(Sub(ByRef b As Boolean) loButton.FirePressed(e, b)),
            Sub()
                ' Saving is only a note and a change to OK mode here. Nothing is written to any
                ' table, unlike the real host, which adds or updates the record first.
                If loItem.UniqueID <> "1" Then Return
                If Mode = BoFormMode.fm_ADD_MODE OrElse Mode = BoFormMode.fm_UPDATE_MODE Then
                    App.Note("form " & UniqueID & ": document " & If(Mode = BoFormMode.fm_ADD_MODE, "added", "updated"))
                    Mode = BoFormMode.fm_OK_MODE
                Else
                    lbClose = True
                End If
            End Sub)
        If lbClose Then Close()
    End Sub

    ''' <summary>Types a value into an edit text.</summary>
    Public Sub SetText(ByVal lsItemUid As String, ByVal lsValue As String)
        Dim loEdit As EditText = CType(Items.Item(lsItemUid).Specific, EditText)
        If Not Editable(loEdit.Item) Then Return
        Dim lsOld As String = loEdit.Value
        loEdit.Value = lsValue
        If Not Fire(New ItemEvent(UniqueID, BoEventTypes.et_VALIDATE, lsItemUid, lbChanged:=lsOld <> lsValue), Nothing) Then
            loEdit.Value = lsOld
            Return
        End If
        Fire(New ItemEvent(UniqueID, BoEventTypes.et_VALIDATE, lsItemUid, lbChanged:=lsOld <> lsValue).After(), Nothing)
        If lsOld <> lsValue Then Edited()
    End Sub

    ''' <summary>Presses Enter in an edit text.</summary>
    Public Sub Enter(ByVal lsItemUid As String)
        Dim loEdit As EditText = CType(Items.Item(lsItemUid).Specific, EditText)
        Run(New ItemEvent(UniqueID, BoEventTypes.et_KEY_DOWN, lsItemUid, liChar:=13), Function(e) New Handler(Sub(ByRef b As Boolean) loEdit.FireKeyDown(e, b)))
    End Sub

    ''' <summary>Picks a value in a combo box or a button combo.</summary>
    Public Sub Choose(ByVal lsItemUid As String, ByVal lsValue As String)
        Dim loItem As Item = Items.Item(lsItemUid)
        If Not Editable(loItem) Then Return
        Dim loCombo As IChoosable = CType(loItem.Specific, IChoosable)
        If loCombo.Values.Find(lsValue) Is Nothing Then
            App.Note(lsValue & " is not a value of " & lsItemUid)
            Return
        End If
        If Not Run(New ItemEvent(UniqueID, BoEventTypes.et_COMBO_SELECT, lsItemUid), Nothing, Sub() loCombo.Choose(lsValue)) Then Return
        If TypeOf loItem.Specific Is ComboBox Then Edited()
        If TypeOf loItem.Specific Is ButtonCombo AndAlso CType(loItem.Specific, ButtonCombo).PressAfterSelected Then Press(loItem)
    End Sub

    Public Sub Close()
        App.Forms.List.Remove(Me)
        If App.ActiveForm Is Me Then App.ActiveForm = If(App.Forms.List.Contains(Father), Father, App.Forms.Last())
        App.Note("form " & UniqueID & " closed")
    End Sub

    ''' <summary>A user's change to a document in OK mode puts it in Update mode.</summary>
    Friend Sub Edited()
        If Mode = BoFormMode.fm_OK_MODE AndAlso BusinessObject.ObjectType <> BoObjectType.NONE Then Mode = BoFormMode.fm_UPDATE_MODE
    End Sub

    Friend Function Editable(ByVal loItem As Item) As Boolean
        If loItem.Visible AndAlso loItem.Enabled AndAlso Mode <> BoFormMode.fm_VIEW_MODE Then Return True
        App.Note(loItem.UniqueID & " is not editable")
        Return False
    End Function

    ' ---- the layout ----

    Friend Sub Load(ByVal lsXml As String, ByVal lsUid As String, ByVal loFree As Func(Of String, Boolean), ByVal lsSpareUid As String)
        Dim loForm As XElement = XDocument.Parse(lsXml).Descendants("form").First()
        isUid = If(loFree(lsUid), lsUid, If(loFree(loForm.@uid), loForm.@uid, lsSpareUid))
        If String.IsNullOrEmpty(isType) Then isType = loForm.@FormType
        Width = CInt(If(loForm.@width, "800"))
        If loForm.@mode IsNot Nothing Then iiMode = CType(CInt(loForm.@mode), BoFormMode)
        Dim loSources As XElement = If(loForm.Element("datasources"), New XElement("datasources"))
        For Each loXml In loSources.Elements("DataTables").Elements("DataTable")
            Dim loDt As DataTable = DataSources.DataTables.Add(loXml.@Uid)
            If loXml.Element("Query") IsNot Nothing Then
                loDt.ExecuteQuery(loXml.Element("Query").Value)
            Else
                For Each loCol In loXml.Descendants("Column")
                    loDt.Columns.Add(loCol.@Uid, DataTable.TypeOfCode(CInt(If(loCol.@Type, "1"))))
                Next
            End If
        Next
        For Each loXml In loSources.Elements("dbdatasources").Descendants("datasource")
            Dim loDbds As New DBDataSource(loXml.@tablename)
            loDbds.InsertRecord(0)
            DataSources.DBDataSources.Add(loDbds)
        Next
        For Each loXml In loSources.Elements("userdatasources").Descendants("datasource")
            DataSources.UserDataSources.Add(loXml.@uid)
        Next
        Dim loBo As XElement = loForm.Element("BusinessObject")
        If loBo IsNot Nothing Then
            BusinessObject.ObjectType = CType([Enum].Parse(GetType(BoObjectType), loBo.@ObjectType), BoObjectType)
            BusinessObject.MainTable = loBo.@MainTable
        End If
        For Each loXml In loForm.Elements("ChooseFromListCollection").Descendants("ChooseFromList")
            ChooseFromLists(loXml.@UniqueID) = If(loXml.@ObjectType = "10000206", "OBIN", loXml.@ObjectType)
        Next
        For Each loXml In loForm.Elements("items").Elements("action").Elements("item")
            Dim loItem As New Item(Me, loXml)
            Dim loSpec As XElement = If(loXml.Element("specific"), New XElement("specific"))
            Select Case loItem.Type
                Case 4 : loItem.Specific = New Button(loItem)
                Case 8 : loItem.Specific = New StaticText(loItem)
                Case 16 : loItem.Specific = New EditText(loItem, Bind(loXml.Element("databind")))
                Case 113 : loItem.Specific = New ComboBox(loItem, Bind(loXml.Element("databind")), loSpec)
                Case 130 : loItem.Specific = New ButtonCombo(loItem)
                Case 127 : loItem.Specific = New Matrix(loItem, loSpec.Elements("columns").Elements("action").Elements("column").Select(
                               Function(c) New Column(c.@uid, c.@visible <> "0", c.@editable = "1", Bind(c.Element("databind")), c.@ChooseFromListUID, c.@ChooseFromListAlias)))
            End Select
            Items.Add(loItem)
        Next
    End Sub

    Private Shared Function Bind(ByVal loXml As XElement) As DataBind
        If loXml Is Nothing Then Return New DataBind(BoDataBindType.dbs_None, "", "")
        If loXml.Element("DataTable") IsNot Nothing Then Return New DataBind(BoDataBindType.dbs_DataTable, loXml.Element("DataTable").@UniqueId, loXml.Element("DataTable").@ColumnUID)
        If loXml.@databound <> "1" Then Return New DataBind(BoDataBindType.dbs_None, "", "")
        If String.IsNullOrEmpty(loXml.@table) Then Return New DataBind(BoDataBindType.dbs_UserDataSource, loXml.@alias, loXml.@alias)
        Return New DataBind(BoDataBindType.dbs_DBDataSource, loXml.@table, loXml.@alias)
    End Function
End Class

''' <summary>The host's collections: a list it fills, handed out for reading.</summary>
Public Class HostList(Of T)
    Implements IEnumerable(Of T)
    Friend ReadOnly List As New List(Of T)

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return List.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
