' Loads the confirmation settings stored for one queue. SetOpenConfirmation reads the
' tbl_OpenConfirmation row for QueueID and copies its Subject and Message text and nine on/off
' columns into the private fields that the properties expose. ConnectionString and QueueID must be
' set before the call. The other properties only reflect what it loaded or what a caller assigned,
' since nothing here writes back to the database.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class OpenConfirmation

    Private _strConnectionString As String
    Private _intQueueID As Integer
    Private _strSubject As String
    Private _strMessage As String
    ''' <summary>
    ''' Each Boolean field mirrors the column of the same name in tbl_OpenConfirmation, with NULL
    ''' read as False.
    ''' </summary>
    Private _blnCallNumber As Boolean
    Private _blnTimeLogged As Boolean
    Private _blnHDOperator As Boolean
    Private _blnProblem As Boolean
    Private _blnDescription As Boolean
    Private _blnHDQueue As Boolean
    Private _blnHDSkillGroup As Boolean
    Private _blnHDUser As Boolean
    Private _blnPriority As Boolean


    ''' <summary>
    ''' QueueID selects the row that SetOpenConfirmation loads; it stays 0 if never set.
    ''' </summary>
    Public Property QueueID() As Integer
        Get
            QueueID = _intQueueID
        End Get
        Set(Value As Integer)
            _intQueueID = Value
        End Set
    End Property

    Public Property ConnectionString() As String
        Get
            ConnectionString = _strConnectionString
        End Get
        Set(Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Subject = _strSubject
        End Get
        Set(Value As String)
            _strSubject = Value
        End Set
    End Property

    Public Property Message() As String
        Get
            Message = _strMessage
        End Get
        Set(Value As String)
            _strMessage = Value
        End Set
    End Property

    Public Property CallNumber() As Boolean
        Get
            CallNumber = _blnCallNumber
        End Get
        Set(Value As Boolean)
            _blnCallNumber = Value
        End Set
    End Property

    Public Property TimeLogged() As Boolean
        Get
            TimeLogged = _blnTimeLogged
        End Get
        Set(Value As Boolean)
            _blnTimeLogged = Value
        End Set
    End Property

    Public Property HDOperator() As Boolean
        Get
            HDOperator = _blnHDOperator
        End Get
        Set(Value As Boolean)
            _blnHDOperator = Value
        End Set
    End Property

    Public Property Problem() As Boolean
        Get
            Problem = _blnProblem
        End Get
        Set(Value As Boolean)
            _blnProblem = Value
        End Set
    End Property

    Public Property Description() As Boolean
        Get
            Description = _blnDescription
        End Get
        Set(Value As Boolean)
            _blnDescription = Value
        End Set
    End Property

    Public Property HDQueue() As Boolean
        Get
            HDQueue = _blnHDQueue
        End Get
        Set(Value As Boolean)
            _blnHDQueue = Value
        End Set
    End Property

    Public Property HDSkillGroup() As Boolean
        Get
            HDSkillGroup = _blnHDSkillGroup
        End Get
        Set(Value As Boolean)
            _blnHDSkillGroup = Value
        End Set
    End Property

    Public Property HDUser() As Boolean
        Get
            HDUser = _blnHDUser
        End Get
        Set(Value As Boolean)
            _blnHDUser = Value
        End Set
    End Property

    Public Property Priority() As Boolean
        Get
            Priority = _blnPriority
        End Get
        Set(Value As Boolean)
            _blnPriority = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns True and fills the fields when a row exists for QueueID. With no row it returns
    ''' False and every field keeps its previous value, so reusing one instance for several queues
    ''' can carry values over from an earlier queue.
    ''' </summary>
    Public Function SetOpenConfirmation() As Boolean

        Dim blnFlag As Boolean = False
        Dim objRs As SqlDataReader
        Dim strQuery As String

        ' QueueID is an Integer, so the concatenation yields only digits; QueueID 12 gives "Where
        ' QueueID = 12". With SELECT *, fields are read by column name, so a renamed or missing
        ' column makes Item throw IndexOutOfRangeException.
        strQuery = "SELECT * From tbl_OpenConfirmation " & _
                    "Where QueueID = " & _intQueueID

        objRs = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strQuery)

        ' Only the first matching row is used if several share the QueueID.
        If objRs.Read() Then

            blnFlag = True
            ' Prefixing "" turns a NULL Subject or Message into an empty string instead of DBNull.
            _strSubject = "" & objRs.Item("Subject")
            _strMessage = "" & objRs.Item("Message")
            If IsDBNull(objRs.Item("CallNumber")) = False Then
                ' CBool converts the bit value. Every flag below follows this same pattern, so a
                ' new flag column needs its own IsDBNull check, field and property.
                _blnCallNumber = CBool(objRs.Item("CallNumber"))
            Else
                _blnCallNumber = False
            End If
            If IsDBNull(objRs.Item("TimeLogged")) = False Then
                _blnTimeLogged = CBool(objRs.Item("TimeLogged"))
            Else
                _blnTimeLogged = False
            End If
            If IsDBNull(objRs.Item("HDOperator")) = False Then
                _blnHDOperator = CBool(objRs.Item("HDOperator"))
            Else
                _blnHDOperator = False
            End If
            If IsDBNull(objRs.Item("Problem")) = False Then
                _blnProblem = CBool(objRs.Item("Problem"))
            Else
                _blnProblem = False
            End If
            If IsDBNull(objRs.Item("Description")) = False Then
                _blnDescription = CBool(objRs.Item("Description"))
            Else
                _blnDescription = False
            End If
            If IsDBNull(objRs.Item("HDQueue")) = False Then
                _blnHDQueue = CBool(objRs.Item("HDQueue"))
            Else
                _blnHDQueue = False
            End If
            If IsDBNull(objRs.Item("HDSkillGroup")) = False Then
                _blnHDSkillGroup = CBool(objRs.Item("HDSkillGroup"))
            Else
                _blnHDSkillGroup = False
            End If
            If IsDBNull(objRs.Item("HDUser")) = False Then
                _blnHDUser = CBool(objRs.Item("HDUser"))
            Else
                _blnHDUser = False
            End If
            If IsDBNull(objRs.Item("Priority")) = False Then
                _blnPriority = CBool(objRs.Item("Priority"))
            Else
                _blnPriority = False
            End If


        End If
        objRs.Close()
        objRs = Nothing

        Return blnFlag

    End Function

End Class
