' Stand-in for the ERP framework (RBControl): loads business objects and runs the module's SQL
' against the SQLite database of a root namespace.
Imports RBControl.DBs

Public Class ObjectCreationManager

    Public Enum LoadSource
        [Default]
        DB
        Database
    End Enum

    ''' <summary>
    ''' The objects of the type whose rows fit the WHERE clause, as a List(Of type); values are
    ''' the clause's parameters @p0, @p1, ...
    ''' </summary>
    Public Shared Function getListByFilter(filter As String, type As Type, rootNameSpace As String, ParamArray values() As Object) As IList
        Return BaseClassData.loadList(type, rootNameSpace, "SELECT * FROM " & type.Name & " WHERE " & filter, values)
    End Function

    ''' <summary>
    ''' The object of the type with that ID, or Nothing.
    ''' </summary>
    Public Shared Function getObjectByID(id As Integer, type As Type, rootNameSpace As String, Optional source As LoadSource = LoadSource.Default, Optional isolationLevel As IsolationLevel = IsolationLevel.Unspecified) As Object
        Dim list = BaseClassData.loadList(type, rootNameSpace, "SELECT * FROM " & type.Name & " WHERE " & BaseClassData.keyName(type) & " = @p0", id)
        Return If(list.Count > 0, list(0), Nothing)
    End Function

    ''' <summary>
    ''' Runs the query and returns the first column of its rows.
    ''' </summary>
    Public Shared Function ExecuteCommandAndReturnIDs(sql As String, rootNameSpace As String, isolationLevel As IsolationLevel) As List(Of Integer)
        Return DataBaseManager.getDataTable(sql, rootNameSpace).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToList()
    End Function

End Class
