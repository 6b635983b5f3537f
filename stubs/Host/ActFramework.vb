' Stand-in of the host's framework types (Act.Framework): only what the add-in calls, doing their
' plain work. The host program itself can't be had here.
Namespace Act.Framework

    Public Class ActFramework
        Public ReadOnly Property CurrentUser As New User
        Public ReadOnly Property Database As New Database.DatabaseManager
        Public ReadOnly Property Contacts As New Contacts.ContactManager
    End Class

    Public Class User
        Public Property UserLogOn As String
    End Class

End Namespace

Namespace Act.Framework.Database

    Public Class DatabaseLockInformation
    End Class

    Public Delegate Sub DatabaseLockEventHandler(ByVal sender As Object, ByVal LockInfo As DatabaseLockInformation)

    Public Class DatabaseManager
        ''' <summary>
        ''' Nothing in this stub raises BeforeDatabaseLock, whereas the host raises it before
        ''' locking its database.
        ''' </summary>
        Public Event BeforeDatabaseLock As DatabaseLockEventHandler
    End Class

End Namespace

Namespace Act.Framework.Contacts

    Public Class ContactFieldDescriptor
        Public Sub New(ByVal displayName As String, ByVal tableName As String, ByVal columnName As String)
            Me.DisplayName = displayName
            Me.TableName = tableName
            Me.ColumnName = columnName
        End Sub

        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property TableName As String
        Public ReadOnly Property ColumnName As String
    End Class

    Public Class ContactManager
        ''' <summary>The descriptors GetContactFieldDescriptors returns.</summary>
        Public Property FieldDescriptors As ContactFieldDescriptor() = New ContactFieldDescriptor() {}

        Public Function GetContactFieldDescriptors() As ContactFieldDescriptor()
            Return FieldDescriptors
        End Function
    End Class

End Namespace

Namespace Act.Framework.Companies

    Public Class CompanyFieldDescriptor
    End Class

End Namespace
