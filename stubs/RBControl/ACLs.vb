' Stand-in for the ERP framework (RBControl): access control. A grant is a row (operation,
' resource) of the table ACL in the database of the root namespace; no row, no grant.
Imports RBControl.DBs

Namespace ACLs

    Public Class ACLResource
        Public Enum TagResource
            hartmannsync
            sync_edifact
            RBCEdifactSync
            BergmannSyncResource
        End Enum
    End Class

    Public Class ACLOperation
        Public Enum ACLOperationType
            bearbeiten
            OP
            OP_write
            execute
        End Enum
    End Class

    ''' <summary>
    ''' The same check under the name the tabs use.
    ''' </summary>
    Public Class ACLControl
        Public Class ACLController
            Inherits RBControl.ACLControl.ACLController
        End Class
    End Class

End Namespace

Namespace ACLControl

    Public Class ACLController

        Public Shared Function IsGranted(operation As ACLs.ACLOperation.ACLOperationType, resource As String, rootNameSpace As String) As Boolean
            Return DataBaseManager.getDataTable("SELECT 1 FROM ACL WHERE operation = @p0 AND resource = @p1", rootNameSpace, operation.ToString(), resource).Rows.Count > 0
        End Function

    End Class

End Namespace
