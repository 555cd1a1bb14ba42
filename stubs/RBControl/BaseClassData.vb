' Stand-in for the ERP framework (RBControl): the base of the business objects. Each class is one
' table of the database its RootNameSpace names; its key column is the class name & "ID" and its
' columns are its settable public properties of plain types.
Imports System.Globalization
Imports System.Reflection
Imports Mono.Data.Sqlite
Imports RBControl.DBs

Public MustInherit Class BaseClassData

    Public Property RootNameSpace As String = Configs.DranolorNGConfig.RootNameSpace
    Public Property editMode As Boolean
    Public Property isModified As Boolean
    Public Property editedByObject As BaseClassData
    Public Property [Error] As String

    Public ReadOnly Property tableName As String
        Get
            Return Me.GetType().Name
        End Get
    End Property

    Public Property ID As Integer?
        Get
            Return keyProperty(Me.GetType()).GetValue(Me)
        End Get
        Set(value As Integer?)
            keyProperty(Me.GetType()).SetValue(Me, value)
        End Set
    End Property

    Public Overridable ReadOnly Property translatedDocumentName As String
        Get
            Return tableName & " " & ID
        End Get
    End Property

    Public Overridable ReadOnly Property translatedFullDocumentName As String
        Get
            Return translatedDocumentName
        End Get
    End Property

    Public Sub BeginEdit(editedBy As BaseClassData)
        editMode = True
        editedByObject = editedBy
    End Sub

    ''' <summary>
    ''' Edits the object as a part of editedBy, which is then modified.
    ''' </summary>
    Public Sub BeginNestedEdit(editedBy As BaseClassData, Optional mustloadNewInstance As Boolean = False, Optional pushChangesOnTopLevel As Boolean = False, Optional loadPositions As Boolean = False)
        BeginEdit(editedBy)
        If editedBy IsNot Me Then editedBy.isModified = True
    End Sub

    Public Sub CancelEdit(editedBy As BaseClassData)
        editMode = False
        editedByObject = Nothing
    End Sub

    ''' <summary>
    ''' Writes the object's row, a new one while it has no ID, and returns its ID.
    ''' </summary>
    Public Overridable Function Save() As Integer
        Dim props = columns(Me.GetType())
        Dim values = props.Select(Function(p) toDb(p.GetValue(Me))).ToArray()
        Dim names = {keyName(Me.GetType())}.Concat(props.Select(Function(p) p.Name))
        Dim params = names.Select(Function(n, i) "@p" & i)
        Using con = DataBaseManager.getConnection(RootNameSpace)
            DataBaseManager.executeNonQuery(con, "INSERT OR REPLACE INTO " & tableName & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", params) & ")", {CObj(ID)}.Concat(values).ToArray())
            If Not ID.HasValue Then ID = CInt(DataBaseManager.createCommand(con, "SELECT last_insert_rowid()").ExecuteScalar())
        End Using
        editMode = False
        isModified = False
        Return ID.Value
    End Function

    ''' <summary>
    ''' The parts of this object: the rows of T's table whose column is id, in the order given.
    ''' </summary>
    Protected Function loadParts(Of T As BaseClassData)(column As String, id As Integer?, Optional orderBy As String = Nothing) As List(Of T)
        If Not id.HasValue Then Return New List(Of T)
        Return ObjectCreationManager.getListByFilter(column & " = @p0" & If(IsNothing(orderBy), "", " ORDER BY " & orderBy), GetType(T), RootNameSpace, id.Value).Cast(Of T).ToList()
    End Function

    ''' <summary>
    ''' The part of this object stored in T's table under column = id, or a new one.
    ''' </summary>
    Protected Function loadPart(Of T As {BaseClassData, New})(column As String, id As Integer?) As T
        Return If(loadParts(Of T)(column, id).FirstOrDefault(), New T())
    End Function

    ''' <summary>
    ''' Saves a part of this object under this object's ID in its column, in this object's database.
    ''' </summary>
    Protected Sub savePart(part As BaseClassData, column As String)
        part.GetType().GetProperty(column, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).SetValue(part, ID)
        part.RootNameSpace = RootNameSpace
        part.Save()
    End Sub

    Public Shared Function SaveObjects(objects As List(Of BaseClassData)) As Boolean
        Return objects.All(Function(o) o.Save() > 0)
    End Function

    Friend Shared Function keyName(t As Type) As String
        Return t.Name & "ID"
    End Function

    Private Shared Function keyProperty(t As Type) As PropertyInfo
        Return t.GetProperty(keyName(t), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
    End Function

    Private Shared ReadOnly plainTypes As Type() = {GetType(String), GetType(Integer), GetType(Decimal), GetType(Double), GetType(Boolean), GetType(Date)}

    ''' <summary>
    ''' The mapped properties of a class, its key left out.
    ''' </summary>
    Private Shared Function columns(t As Type) As List(Of PropertyInfo)
        Return t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(
            Function(p) p.DeclaringType IsNot GetType(BaseClassData) AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso
                plainTypes.Contains(If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)) AndAlso
                Not p.Name.Equals(keyName(t), StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    ''' <summary>
    ''' Creates the table of every business class, and adds columns that an older file lacks.
    ''' </summary>
    Friend Shared Sub createTables(con As SqliteConnection)
        Dim types As Type()
        Try
            types = GetType(BaseClassData).Assembly.GetTypes()
        Catch ex As ReflectionTypeLoadException
            ' Where WPF is missing, the screen classes of this assembly cannot be loaded.
            types = ex.Types
        End Try
        For Each t In types.Where(Function(x) x IsNot Nothing AndAlso x.IsSubclassOf(GetType(BaseClassData)) AndAlso Not x.IsAbstract)
            DataBaseManager.executeNonQuery(con, "CREATE TABLE IF NOT EXISTS " & t.Name & " (" & keyName(t) & " INTEGER PRIMARY KEY AUTOINCREMENT)")
            Dim existing As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using reader = DataBaseManager.createCommand(con, "PRAGMA table_info(" & t.Name & ")").ExecuteReader()
                While reader.Read()
                    existing.Add(reader("name").ToString())
                End While
            End Using
            For Each p In columns(t).Where(Function(x) Not existing.Contains(x.Name))
                Dim u = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                Dim sqlType = If(u Is GetType(Integer), "INTEGER", If(u Is GetType(Decimal) OrElse u Is GetType(Double), "REAL", "TEXT"))
                DataBaseManager.executeNonQuery(con, "ALTER TABLE " & t.Name & " ADD COLUMN " & p.Name & " " & sqlType)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs the SQL and builds one object of the type from each row it returns.
    ''' </summary>
    Friend Shared Function loadList(t As Type, rootNameSpace As String, sql As String, ParamArray values() As Object) As IList
        Dim list = DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(t)), IList)
        Using con = DataBaseManager.getConnection(rootNameSpace), reader = DataBaseManager.createCommand(con, sql, values).ExecuteReader()
            While reader.Read()
                Dim item = DirectCast(Activator.CreateInstance(t), BaseClassData)
                item.RootNameSpace = rootNameSpace
                For i As Integer = 0 To reader.FieldCount - 1
                    Dim p = t.GetProperty(reader.GetName(i), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    If p IsNot Nothing AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 Then p.SetValue(item, fromDb(reader.GetValue(i), p.PropertyType))
                Next
                list.Add(item)
            End While
        End Using
        Return list
    End Function

    Private Shared Function toDb(value As Object) As Object
        If TypeOf value Is Boolean Then Return If(CBool(value), "true", "false")
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf value Is Decimal Then Return CDbl(value)
        Return value
    End Function

    Private Shared Function fromDb(value As Object, t As Type) As Object
        Dim u = If(Nullable.GetUnderlyingType(t), t)
        If IsDBNull(value) Then Return If(u Is t AndAlso u.IsValueType, Activator.CreateInstance(u), Nothing)
        If u Is GetType(Boolean) Then Return value.ToString().Equals("true", StringComparison.OrdinalIgnoreCase) OrElse value.ToString() = "1"
        If u Is GetType(Date) Then Return Date.Parse(value.ToString(), CultureInfo.InvariantCulture)
        Return Convert.ChangeType(value, u, CultureInfo.InvariantCulture)
    End Function

End Class
