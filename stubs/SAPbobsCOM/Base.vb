' Stand-in for the ERP's DI API COM library: the common ground of its business objects.
' An object's state is its fields; the company keeps deep copies of what was added, so a later change to the
' caller's object does not reach the stored one until Update. Line collections work as in the library: the
' collection object itself shows the current line, line 0 exists from the start, Add appends a line and moves
' to it, SetCurrentLine moves to another. Lines nobody filled (the one left by a last Lines.Add()) are dropped.
Imports System.Globalization
Imports System.Reflection

Public MustInherit Class DIObject
    Private Shared ReadOnly FieldCache As New Dictionary(Of Type, FieldInfo())

    Protected Sub New()
        For Each f In DataFields()
            If f.FieldType Is GetType(String) Then f.SetValue(Me, "")
        Next
    End Sub

    Friend Function DataFields() As FieldInfo()
        Dim r As FieldInfo() = Nothing
        SyncLock FieldCache
            If Not FieldCache.TryGetValue(Me.GetType(), r) Then
                Dim l As New List(Of FieldInfo), t = Me.GetType()
                Do While t IsNot GetType(DIObject)
                    l.AddRange(t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly))
                    t = t.BaseType
                Loop
                r = l.ToArray()
                FieldCache(Me.GetType()) = r
            End If
        End SyncLock
        Return r
    End Function

    ''' <summary>Fields that hold the data of one line (not the line collection's own bookkeeping)</summary>
    Friend Function LineFields() As IEnumerable(Of FieldInfo)
        Return DataFields().Where(Function(f) f.DeclaringType IsNot GetType(DILines))
    End Function

    Friend Overridable Function Copy() As DIObject
        Dim c = DirectCast(MemberwiseClone(), DIObject)
        For Each f In DataFields()
            f.SetValue(c, CopyValue(f.GetValue(Me)))
        Next
        Return c
    End Function

    Friend Shared Function CopyValue(v As Object) As Object
        If TypeOf v Is DIObject Then Return DirectCast(v, DIObject).Copy()
        If TypeOf v Is List(Of DIObject) Then Return DirectCast(v, List(Of DIObject)).Select(Function(x) If(x Is Nothing, Nothing, x.Copy())).ToList()
        If TypeOf v Is Dictionary(Of String, Object) Then Return New Dictionary(Of String, Object)(DirectCast(v, Dictionary(Of String, Object)), StringComparer.OrdinalIgnoreCase)
        Return v
    End Function

    Friend Function Blank() As DIObject
        Return DirectCast(Activator.CreateInstance(Me.GetType(), True), DIObject)
    End Function

    ''' <summary>True when nothing was filled in: every field as in a new object, nested lines blank, no user field set</summary>
    Friend Overridable Function IsBlank() As Boolean
        Dim b = Blank()
        For Each f In LineFields()
            Dim v = f.GetValue(Me)
            If TypeOf v Is DIObject Then
                If Not DirectCast(v, DIObject).IsBlank() Then Return False
            ElseIf TypeOf v Is Dictionary(Of String, Object) Then
                If DirectCast(v, Dictionary(Of String, Object)).Count > 0 Then Return False
            ElseIf Not Equals(v, f.GetValue(b)) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>Drops unfilled lines in every line collection of this object</summary>
    Friend Overridable Sub Prune()
        For Each f In LineFields()
            Dim v = TryCast(f.GetValue(Me), DIObject)
            If v IsNot Nothing Then v.Prune()
        Next
    End Sub

    ''' <summary>Turns the dates the caller gave (Date or text as the client shows it) into Date; names the first that is none</summary>
    Friend Overridable Function FixDates() As String
        For Each f In LineFields()
            Dim v = f.GetValue(Me)
            If TypeOf v Is DIObject Then
                Dim bad = DirectCast(v, DIObject).FixDates()
                If bad IsNot Nothing Then Return bad
            ElseIf f.Name.EndsWith("Date") AndAlso v IsNot Nothing AndAlso Not TypeOf v Is Date Then
                Dim d As Date, s = TryCast(v, String)
                If s IsNot Nothing AndAlso s.Trim() = "" Then
                    f.SetValue(Me, Nothing)
                ElseIf s IsNot Nothing AndAlso (Date.TryParseExact(s, {"yyyyMMdd", "yyyy.M.d", "yyyy-M-d", "yyyy/M/d", "yyyy.M.d H:m:s", "yyyy-M-d H:m:s", "yyyy/M/d H:m:s"}, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) OrElse Date.TryParse(s, d)) Then
                    f.SetValue(Me, d)
                Else
                    Return f.Name.TrimStart("_"c) & " is no date: " & v.ToString()
                End If
            End If
        Next
        Return Nothing
    End Function
End Class

Public MustInherit Class DILines
    Inherits DIObject
    ' Rows(i) holds line i; the current line lives in this object's own fields (Rows(Cur) is stale until Sync).
    ' A line kept in Rows has Rows = Nothing.
    Friend Rows As New List(Of DIObject) From {Nothing}
    Friend Cur As Integer

    Private Sub Sync()
        Dim r = Rows
        Rows = Nothing
        Try
            r(Cur) = Copy()
        Finally
            Rows = r
        End Try
    End Sub

    Private Sub Load(i As Integer)
        Cur = i
        Dim s = If(Rows(i), Blank()).Copy()
        For Each f In LineFields()
            f.SetValue(Me, f.GetValue(s))
        Next
    End Sub

    Friend Overrides Function Copy() As DIObject
        If Rows IsNot Nothing Then Sync()
        Return MyBase.Copy()
    End Function

    ''' <summary>The filled lines (the kept line objects themselves)</summary>
    Friend Function Filled() As List(Of DIObject)
        Sync()
        Return Rows.Where(Function(r) Not r.IsBlank()).ToList()
    End Function

    Friend Overrides Function IsBlank() As Boolean
        Return If(Rows Is Nothing, MyBase.IsBlank(), Filled().Count = 0)
    End Function

    Friend Overrides Sub Prune()
        If Rows Is Nothing Then MyBase.Prune() : Return
        Rows = Filled()
        For Each r In Rows
            r.Prune()
        Next
        If Rows.Count = 0 Then Rows.Add(Nothing)
        Load(0)
    End Sub

    Friend Overrides Function FixDates() As String
        If Rows Is Nothing Then Return MyBase.FixDates()
        Sync()
        For Each r In Rows
            Dim bad = r.FixDates()
            If bad IsNot Nothing Then Return bad
        Next
        Load(Cur)
        Return Nothing
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    Public Sub Add()
        Sync()
        Rows.Add(Nothing)
        Load(Rows.Count - 1)
    End Sub

    Public Sub SetCurrentLine(LineNum As Integer)
        If LineNum < 0 OrElse LineNum >= Rows.Count Then Throw New ArgumentOutOfRangeException("LineNum", LineNum, "There are " & Rows.Count & " lines")
        Sync()
        Load(LineNum)
    End Sub

    ''' <summary>Removes the current line; the line after it (or the last) becomes current</summary>
    Public Sub Delete()
        Rows.RemoveAt(Cur)
        If Rows.Count = 0 Then Rows.Add(Nothing)
        Load(Math.Min(Cur, Rows.Count - 1))
    End Sub
End Class

''' <summary>UserFields.Fields.Item("U_x").Value: the values of the object's user-defined fields</summary>
Public Class UserFields
    Inherits DIObject
    Friend Bag As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Bag)
        End Get
    End Property
End Class

Public Class Fields
    Private ReadOnly Bag As Dictionary(Of String, Object)

    Friend Sub New(bag As Dictionary(Of String, Object))
        Me.Bag = bag
    End Sub

    ''' <summary>By name, or by position among the values set</summary>
    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            Dim name = CStr(Index)
            If Not TypeOf Index Is String AndAlso IsNumeric(Index) AndAlso CInt(Index) >= 0 AndAlso CInt(Index) < Bag.Count Then name = Bag.Keys(CInt(Index))
            Return New Field(Bag, name)
        End Get
    End Property
End Class

Public Class Field
    Private ReadOnly Bag As Dictionary(Of String, Object)
    Private ReadOnly Name As String

    Friend Sub New(bag As Dictionary(Of String, Object), name As String)
        Me.Bag = bag
        Me.Name = name
    End Sub

    Public Property Value As Object
        Get
            Dim v As Object = Nothing
            Bag.TryGetValue(Name, v)
            Return v
        End Get
        Set(value As Object)
            Bag(Name) = value
        End Set
    End Property
End Class

''' <summary>
''' What every business object does: Add stores a copy in the company and gives it its key (its own key field,
''' else the next number of its kind), GetByKey reads a stored copy back, Update and Remove act on the one read.
''' Failures return a non-zero code; Company.GetLastError tells which and why.
''' </summary>
Public MustInherit Class BusinessObject
    Inherits DIObject
    Friend Company As Company
    Friend Kind As String          ' the object type: the company keeps one store per kind
    Friend Key As String           ' the key of the stored object this one was added as or read from

    ''' <summary>The key made of the object's own fields; Nothing when the company numbers it</summary>
    Friend Overridable Function NaturalKey() As String
        Return Nothing
    End Function

    ''' <summary>What is missing or wrong for the object to be kept; Nothing when it may be</summary>
    Friend Overridable Function Check() As String
        Return Nothing
    End Function

    Friend Overridable Sub Added()
    End Sub

    Protected Function Store() As Dictionary(Of String, DIObject)
        Return Company.Store(Kind)
    End Function

    Private Function Prepare() As String
        Prune()
        Return If(FixDates(), Check())
    End Function

    Public Function Add() As Integer
        If Not Company.Connected Then Return Company.Fail(-40, "Not connected to a company")
        Key = ""                   ' an object added before is added again as a new one
        Dim err = Prepare(), k = NaturalKey()
        If err IsNot Nothing Then Return Company.Fail(-10, err)
        If k IsNot Nothing AndAlso Store().ContainsKey(k) Then Return Company.Fail(-20, "This entry already exists: " & k.Replace(vbTab, ", "))
        Key = If(k, Company.NextNumber(Kind).ToString())
        Store()(Key) = Copy()
        Added()
        Company.NewObjectCode = Key
        Return Company.Ok()
    End Function

    Public Function GetByKey(ParamArray Keys() As Object) As Boolean
        If Not Company.Connected Then Return Company.Fail(-40, "Not connected to a company") = 0
        Dim k = String.Join(vbTab, Keys.Select(Function(x) CStr(x)))
        Dim o As DIObject = Nothing
        If Not Store().TryGetValue(k, o) Then Return Company.Fail(-30, "No matching records found: " & Kind & " " & k.Replace(vbTab, ", ")) = 0
        Dim c = o.Copy()
        For Each f In DataFields().Where(Function(x) x.Name <> "Company")  ' the reader stays on its own connection
            f.SetValue(Me, f.GetValue(c))
        Next
        Return Company.Ok() = 0
    End Function

    Public Function Update() As Integer
        If Not Company.Connected Then Return Company.Fail(-40, "Not connected to a company")
        If Key = "" OrElse Not Store().ContainsKey(Key) Then Return Company.Fail(-30, "Update: no stored " & Kind & " was read with GetByKey")
        Dim err = Prepare(), k = NaturalKey()
        If err IsNot Nothing Then Return Company.Fail(-10, err)
        If k IsNot Nothing AndAlso Not String.Equals(k, Key, StringComparison.OrdinalIgnoreCase) Then Return Company.Fail(-10, "Update: the key fields cannot change")
        Store()(Key) = Copy()
        Return Company.Ok()
    End Function

    Public Function Remove() As Integer
        If Not Company.Connected Then Return Company.Fail(-40, "Not connected to a company")
        If Key = "" OrElse Not Store().Remove(Key) Then Return Company.Fail(-30, "Remove: no stored " & Kind & " was read with GetByKey")
        Key = ""
        Return Company.Ok()
    End Function
End Class
