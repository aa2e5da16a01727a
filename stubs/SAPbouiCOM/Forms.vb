' Stand-in for the forms of the ERP client's UI API (SAPbouiCOM), which can't be had here: the client's
' own forms take their items from Forms.txt beside this file; opening one opens its user-field side
' form too. The stand-in stores no documents.

Public Enum BoFormMode
    fm_FIND_MODE
    fm_OK_MODE
    fm_UPDATE_MODE
    fm_ADD_MODE
End Enum

Public Enum BoFormItemTypes
    it_BUTTON
    it_EDIT
    it_COMBO_BOX
    it_MATRIX
End Enum

Public Enum BoSearchKey
    psk_Index
    psk_ByValue
End Enum

Public Class Forms
    Implements IEnumerable

    Private ReadOnly m_Forms As New List(Of Form)
    Private m_Active As Form
    Private m_Opened As Integer

    Public ReadOnly Property Count As Integer
        Get
            Return m_Forms.Count
        End Get
    End Property

    ''' <summary>
    ''' A form by its UniqueID, or by its position counted from 0, as the client counts.
    ''' </summary>
    Public Function Item(ByVal Index As Object) As Form
        If TypeOf Index Is String Then
            Dim oForm As Form = m_Forms.Find(Function(f) f.UniqueID = CStr(Index))
            If oForm Is Nothing Then Throw New ArgumentException("Form " & CStr(Index) & " not found")
            Return oForm
        End If
        Return m_Forms(CInt(Index))
    End Function

    Public ReadOnly Property ActiveForm As Form
        Get
            Return m_Active
        End Get
    End Property

    Public Function GetFormByTypeAndCount(ByVal Type As String, ByVal Count As Integer) As Form
        Dim oForm As Form = m_Forms.Find(Function(f) f.Type = Type AndAlso f.TypeCount = Count)
        If oForm Is Nothing Then Throw New ArgumentException("Form " & Type & " " & Count & " not found")
        Return oForm
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Forms.ToList().GetEnumerator()
    End Function

    ''' <summary>
    ''' Opens a form of the given type with its side form, in add mode, and makes it active.
    ''' </summary>
    Friend Function Open(ByVal Type As String) As Form
        Dim oForm As Form = Create(Type)
        oForm.UDFFormUID = Create("-" & Type).UniqueID
        m_Active = oForm
        Return oForm
    End Function

    Private Function Create(ByVal Type As String) As Form
        m_Opened += 1
        Dim oForm As New Form(Me, "F_" & m_Opened, Type, m_Forms.FindAll(Function(f) f.Type = Type).Count + 1)
        Using definitions As New IO.StreamReader(GetType(Forms).Assembly.GetManifestResourceStream("Forms.txt"))
            While Not definitions.EndOfStream
                Dim words As String() = definitions.ReadLine().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length < 3 OrElse words(0) <> Type Then Continue While
                If words(1) = "table" Then
                    oForm.Table = words(2)
                    Continue While
                End If
                oForm.Items.Add(words(1), [Enum].Parse(GetType(BoFormItemTypes), words(2))).Define(words.Skip(3).ToArray())
            End While
        End Using
        m_Forms.Add(oForm)
        Return oForm
    End Function

    Friend Sub Remove(ByVal oForm As Form)
        m_Forms.Remove(oForm)
        If m_Active Is oForm Then m_Active = m_Forms.FindLast(Function(f) Not f.Type.StartsWith("-"))
    End Sub

    Friend Sub Activate(ByVal oForm As Form)
        m_Active = oForm
    End Sub
End Class

Public Class Form
    Private ReadOnly m_Forms As Forms
    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Type As String
    Public ReadOnly Property TypeCount As Integer
    Public ReadOnly Property Items As New Items
    Public ReadOnly Property DataSources As New DataSources
    Public Property Mode As BoFormMode = BoFormMode.fm_ADD_MODE
    Public Property UDFFormUID As String = ""
    ' The table of the documents that the form shows, if any.
    Friend Table As String = ""

    Friend Sub New(ByVal Forms As Forms, ByVal UniqueID As String, ByVal Type As String, ByVal TypeCount As Integer)
        m_Forms = Forms
        Me.UniqueID = UniqueID
        Me.Type = Type
        Me.TypeCount = TypeCount
    End Sub

    Public Sub Freeze(ByVal newVal As Boolean)
    End Sub

    Public Sub Close()
        m_Forms.Remove(Me)
    End Sub

    Public ReadOnly Property Selected As Boolean
        Get
            Return m_Forms.ActiveForm Is Me
        End Get
    End Property

    Public Sub [Select]()
        m_Forms.Activate(Me)
    End Sub
End Class

Public Class Items
    Implements IEnumerable

    Private ReadOnly m_Items As New List(Of Item)

    Public Function Add(ByVal UniqueID As String, ByVal Type As BoFormItemTypes) As Item
        Dim oItem As New Item(UniqueID, Type)
        m_Items.Add(oItem)
        Return oItem
    End Function

    ''' <summary>
    ''' Throws for an item that the form doesn't have, as the client does.
    ''' </summary>
    Public Function Item(ByVal Index As String) As Item
        If Not Exists(Index) Then Throw New ArgumentException("Item " & Index & " not found")
        Return m_Items.Find(Function(i) i.UniqueID = Index)
    End Function

    Friend Function Exists(ByVal UniqueID As String) As Boolean
        Return m_Items.Exists(Function(i) i.UniqueID = UniqueID)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator()
    End Function
End Class

Public Class Item
    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Specific As Object
    Public Property Top As Integer
    Public Property Left As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Visible As Boolean = True

    Friend Sub New(ByVal UniqueID As String, ByVal Type As BoFormItemTypes)
        Me.UniqueID = UniqueID
        Select Case Type
            Case BoFormItemTypes.it_BUTTON
                Specific = New Button
            Case BoFormItemTypes.it_COMBO_BOX
                Specific = New ComboBox
            Case BoFormItemTypes.it_MATRIX
                Specific = New Matrix
            Case Else
                Specific = New EditText
        End Select
    End Sub

    ''' <summary>
    ''' Takes the rest of a Forms.txt line: a caption, a combo box's values or a matrix's columns.
    ''' </summary>
    Friend Sub Define(ByVal Words As String())
        If TypeOf Specific Is Button Then
            Specific.Caption = String.Join(" ", Words)
        ElseIf TypeOf Specific Is ComboBox Then
            DirectCast(Specific, ComboBox).ValidValues.AddRange(Words)
        ElseIf TypeOf Specific Is Matrix Then
            For Each column As String In Words
                DirectCast(Specific, Matrix).Columns.Add(column)
            Next
        End If
    End Sub

    Friend Sub SetValue(ByVal Value As String)
        If TypeOf Specific Is ComboBox Then
            Specific.Select(Value)
        Else
            Specific.Value = Value
        End If
    End Sub

    ''' <summary>
    ''' What the client shows of the item: a caption or a value.
    ''' </summary>
    Friend ReadOnly Property Text As String
        Get
            If TypeOf Specific Is Button Then Return Specific.Caption
            If TypeOf Specific Is Matrix Then Return ""
            Return Specific.Value
        End Get
    End Property
End Class

Public Class Button
    Public Property Caption As String = ""
End Class

Public Class EditText
    Public Property Value As String = ""
End Class

Public Class ComboBox
    Public Property Value As String = ""
    Friend ReadOnly ValidValues As New List(Of String)

    ''' <summary>
    ''' Picks the value given, or, with psk_Index, the entry at that position; a position that is
    ''' not a number throws, as the client does.
    ''' </summary>
    Public Sub [Select](ByVal SearchKey As Object, Optional ByVal SearchType As BoSearchKey = BoSearchKey.psk_ByValue)
        If SearchType = BoSearchKey.psk_Index Then
            Value = ValidValues(CInt(SearchKey))
        Else
            Value = CStr(SearchKey)
        End If
    End Sub
End Class

Public Class Matrix
    Public ReadOnly Property Columns As New Columns
End Class

Public Class Columns
    Private ReadOnly m_Columns As New Dictionary(Of String, Column)

    Public Function Item(ByVal Index As String) As Column
        If Not m_Columns.ContainsKey(Index) Then Throw New ArgumentException("Column " & Index & " not found")
        Return m_Columns(Index)
    End Function

    Friend Sub Add(ByVal UniqueID As String)
        m_Columns.Add(UniqueID, New Column)
    End Sub
End Class

Public Class Column
    Public ReadOnly Property Cells As New Cells
End Class

''' <summary>
''' A matrix starts with one empty row; a later row is there once it is set.
''' </summary>
Public Class Cells
    Private ReadOnly m_Cells As New Dictionary(Of Integer, Cell)

    Public Function Item(ByVal Index As Integer) As Cell
        If Not m_Cells.ContainsKey(Index) Then m_Cells.Add(Index, New Cell)
        Return m_Cells(Index)
    End Function
End Class

Public Class Cell
    Public ReadOnly Property Specific As New EditText
End Class

Public Class DataSources
    Public ReadOnly Property DBDataSources As New DBDataSources
End Class

Public Class DBDataSources
    Public Function Add(ByVal TableName As String) As DBDataSource
        Return New DBDataSource
    End Function
End Class

Public Class DBDataSource
End Class
