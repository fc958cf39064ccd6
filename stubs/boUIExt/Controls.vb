' Stand-in for the host's UI API: the simple items of a form and what they are bound to.

Friend Interface IPressable
    Sub FirePressed(ByVal pVal As ItemEvent, ByRef lbBubble As Boolean)
End Interface

Friend Interface IChoosable
    ReadOnly Property Values As ValidValues
    Sub Choose(ByVal lsValue As String)
End Interface

''' <summary>What an item or a column shows: a DataTable column, a DBDataSource field or a user data source.</summary>
Public Class DataBind
    Public ReadOnly Property Kind As BoDataBindType
    Public ReadOnly Property TableName As String
    Public ReadOnly Property [Alias] As String

    Friend Sub New(ByVal liKind As BoDataBindType, ByVal lsTable As String, ByVal lsAlias As String)
        Kind = liKind
        TableName = lsTable
        [Alias] = lsAlias
    End Sub

    ''' <summary>The bound value of a single item (the current record of a DBDataSource).</summary>
    Friend Property Value(ByVal loForm As Form) As String
        Get
            Select Case Kind
                Case BoDataBindType.dbs_UserDataSource : Return loForm.DataSources.UserDataSources.Item(TableName).ValueEx
                Case BoDataBindType.dbs_DBDataSource
                    Dim loDbds As DBDataSource = loForm.DataSources.DBDataSources.Item(TableName)
                    Return If(loDbds.Size > 0, loDbds.GetValue([Alias], loDbds.Offset), "")
            End Select
            Return Nothing
        End Get
        Set(ByVal value As String)
            Select Case Kind
                Case BoDataBindType.dbs_UserDataSource : loForm.DataSources.UserDataSources.Item(TableName).ValueEx = value
                Case BoDataBindType.dbs_DBDataSource : loForm.DataSources.DBDataSources.Item(TableName).SetValue([Alias], value)
            End Select
        End Set
    End Property
End Class

Public Class Button
    Implements IPressable
    Public Event On_Pressed(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public ReadOnly Property Item As Item

    Friend Sub New(ByVal loItem As Item)
        Item = loItem
    End Sub

    Friend Sub FirePressed(ByVal pVal As ItemEvent, ByRef lbBubble As Boolean) Implements IPressable.FirePressed
        RaiseEvent On_Pressed(pVal.FormUID, pVal, lbBubble)
    End Sub
End Class

Public Class ValidValue
    Public ReadOnly Property Value As String
    Public ReadOnly Property Description As String

    Friend Sub New(ByVal lsValue As String, ByVal lsDescription As String)
        Value = lsValue
        Description = lsDescription
    End Sub
End Class

Public Class ValidValues
    Inherits HostList(Of ValidValue)

    Public Sub Add(ByVal lsValue As String, ByVal lsDescription As String)
        List.Add(New ValidValue(lsValue, lsDescription))
    End Sub

    Public Sub Clear(Optional ByVal lbUnused As Boolean = False)
        List.Clear()
    End Sub

    ''' <summary>
    ''' This Item accepts only a position and throws outside 0 to Count - 1. The UI API's
    ''' ValidValues.Item also accepts the value itself.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal liIndex As Integer) As ValidValue
        Get
            If liIndex < 0 OrElse liIndex >= List.Count Then Throw New ArgumentOutOfRangeException(NameOf(liIndex), "No valid value at index " & liIndex)
            Return List(liIndex)
        End Get
    End Property

    Friend Function Find(ByVal lsValue As String) As ValidValue
        Return List.FirstOrDefault(Function(v) v.Value = lsValue)
    End Function

    ''' <summary>The valid value of a Select call: by index or by value.</summary>
    Friend Function Pick(ByVal loValue As Object, ByVal liKey As BoSearchKey) As ValidValue
        If liKey = BoSearchKey.psk_Index Then Return Item(CInt(loValue))
        Dim loFound As ValidValue = Find(CStr(loValue))
        If loFound Is Nothing Then Throw New ArgumentException("No valid value " & CStr(loValue))
        Return loFound
    End Function
End Class

''' <summary>A button with a drop-down of entries.</summary>
Public Class ButtonCombo
    Implements IPressable, IChoosable
    Public Event On_Pressed(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public ReadOnly Property Item As Item
    Public ReadOnly Property ValidValues As New ValidValues
    Public Property PressAfterSelected As Boolean
    Public ReadOnly Property Selected As ValidValue

    Friend Sub New(ByVal loItem As Item)
        Item = loItem
    End Sub

    Public Sub [Select](ByVal loValue As Object, ByVal liKey As BoSearchKey)
        _Selected = ValidValues.Pick(loValue, liKey)
    End Sub

    Private ReadOnly Property Values As ValidValues Implements IChoosable.Values
        Get
            Return ValidValues
        End Get
    End Property

    Private Sub Choose(ByVal lsValue As String) Implements IChoosable.Choose
        [Select](lsValue, BoSearchKey.psk_ByValue)
    End Sub

    Friend Sub FirePressed(ByVal pVal As ItemEvent, ByRef lbBubble As Boolean) Implements IPressable.FirePressed
        RaiseEvent On_Pressed(pVal.FormUID, pVal, lbBubble)
    End Sub
End Class

''' <summary>A combo box whose value is its bound field.</summary>
Public Class ComboBox
    Implements IChoosable
    Private ReadOnly ioBind As DataBind
    Private isValue As String = ""
    Public ReadOnly Property Item As Item
    Public ReadOnly Property ValidValues As New ValidValues

    Friend Sub New(ByVal loItem As Item, ByVal loBind As DataBind, ByVal loSpecific As XElement)
        Item = loItem
        ioBind = loBind
        For Each loXml In loSpecific.Descendants("ValidValue")
            ValidValues.Add(loXml.@value, loXml.@description)
        Next
    End Sub

    Public ReadOnly Property Value As String
        Get
            Return If(ioBind.Value(Item.Form), isValue)
        End Get
    End Property

    Public Sub [Select](ByVal loValue As Object, ByVal liKey As BoSearchKey)
        Dim lsValue As String = ValidValues.Pick(loValue, liKey).Value
        isValue = lsValue
        ioBind.Value(Item.Form) = lsValue
    End Sub

    Private ReadOnly Property Values As ValidValues Implements IChoosable.Values
        Get
            Return ValidValues
        End Get
    End Property

    Private Sub Choose(ByVal lsValue As String) Implements IChoosable.Choose
        [Select](lsValue, BoSearchKey.psk_ByValue)
    End Sub
End Class

Public Class EditText
    Private ReadOnly ioBind As DataBind
    Private isValue As String = ""
    Public Event On_KeyDown(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public ReadOnly Property Item As Item

    Friend Sub New(ByVal loItem As Item, ByVal loBind As DataBind)
        Item = loItem
        ioBind = loBind
    End Sub

    Public Property Value As String
        Get
            Return If(ioBind.Value(Item.Form), isValue)
        End Get
        Set(ByVal value As String)
            isValue = value
            ioBind.Value(Item.Form) = value
        End Set
    End Property

    Friend Sub FireKeyDown(ByVal pVal As ItemEvent, ByRef lbBubble As Boolean)
        RaiseEvent On_KeyDown(pVal.FormUID, pVal, lbBubble)
    End Sub
End Class

Public Class StaticText
    Public ReadOnly Property Item As Item

    Friend Sub New(ByVal loItem As Item)
        Item = loItem
    End Sub
End Class
