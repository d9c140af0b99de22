Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Settings and e-mail subject and message templates for one queue. GetQueueDetails loads them
''' from tbl_Queues for _intQueueID.
''' </summary>
Public Class QueueDetails

    Private _strConnectionString As String
    ''' <summary>
    ''' Passed unchanged to SqlHelper.ExecuteReader in GetQueueDetails, so it must hold a valid SQL
    ''' Server connection string before that call. The class keeps no open connection between calls.
    ''' </summary>
    Private _intQueueID As Integer
    ''' <summary>
    ''' The string fields from here down hold Nothing until a setter or a successful GetQueueDetails
    ''' assigns them.
    ''' </summary>
    Private _strQueueName As String
    Private _strQueueDescription As String
    Private _strPrimaryDisplayName As String
    Private _strPrimaryAddress As String
    Private _strSecondaryDisplayName As String
    Private _strSecondaryAddress As String
    Private _intPriorityStart As Integer
    ''' <summary>
    ''' Loaded from the QueueStatus column, with NULL read as False, so a stored False cannot be
    ''' told apart from a missing value.
    ''' </summary>
    Private _blnQueueStatus As Boolean
    Private _blnOpenConfirmationOnAutoLog As Boolean
    Private _strQueueSignature As String
    ''' <summary>
    ''' GetQueueDetails does not query these four Open and Closed fields, unlike the other subject
    ''' and message fields. Loading never changes them, so they hold only what a caller assigns
    ''' through their properties.
    ''' </summary>
    Private _strOpenSubject As String
    Private _strOpenMessage As String
    Private _strClosedSubject As String
    Private _strClosedMessage As String
    Private _strQWSubject As String
    Private _strQWMessage As String
    Private _strGWSubject As String
    Private _strGWMessage As String
    Private _strCWSubject As String
    Private _strCWMessage As String
    Private _strDDSubject As String
    Private _strDDMessage As String
    Private _intDDAlert As Integer
    Private _strESDSubject As String
    Private _strESDMessage As String
    Private _intESDAlert As Integer
    Private _strCAASubject As String
    Private _strCAAMessage As String
    Private _strESubject As String
    Private _strEMessage As String
    Private _strANSubject As String
    Private _strANMessage As String
    Private _strAENSubject As String
    Private _strAENMessage As String


    ''' <summary>
    ''' Every property in this class follows one pattern: the getter returns by assigning to the
    ''' property's own name, and the setter stores the value with no check. Setting a property
    ''' changes only this object, and no method in the class writes back to tbl_Queues.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            ConnectionString = _strConnectionString
        End Get
        Set(Value As String)
            _strConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting QueueID does not reload anything. The other properties keep the previous queue's
    ''' values until GetQueueDetails runs again for the new ID.
    ''' </summary>
    Public Property QueueID() As Integer
        Get
            QueueID = _intQueueID
        End Get
        Set(Value As Integer)
            _intQueueID = Value
        End Set
    End Property

    Public Property QueueName() As String
        Get
            QueueName = _strQueueName
        End Get
        Set(Value As String)
            _strQueueName = Value
        End Set
    End Property

    Public Property QueueDescription() As String
        Get
            QueueDescription = _strQueueDescription
        End Get
        Set(Value As String)
            _strQueueDescription = Value
        End Set
    End Property

    Public Property PrimaryDisplayName() As String
        Get
            PrimaryDisplayName = _strPrimaryDisplayName
        End Get
        Set(Value As String)
            _strPrimaryDisplayName = Value
        End Set
    End Property

    Public Property PrimaryAddress() As String
        Get
            PrimaryAddress = _strPrimaryAddress
        End Get
        Set(Value As String)
            _strPrimaryAddress = Value
        End Set
    End Property

    Public Property SecondaryDisplayName() As String
        Get
            SecondaryDisplayName = _strSecondaryDisplayName
        End Get
        Set(Value As String)
            _strSecondaryDisplayName = Value
        End Set
    End Property

    Public Property SecondaryAddress() As String
        Get
            SecondaryAddress = _strSecondaryAddress
        End Get
        Set(Value As String)
            _strSecondaryAddress = Value
        End Set
    End Property

    Public Property QueueSignature() As String
        Get
            QueueSignature = _strQueueSignature
        End Get
        Set(Value As String)
            _strQueueSignature = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the PriorityStart column. A NULL column loads as 0.
    ''' </summary>
    Public Property PriorityStart() As Integer
        Get
            PriorityStart = _intPriorityStart
        End Get
        Set(Value As Integer)
            _intPriorityStart = Value
        End Set
    End Property

    Public Property QueueStatus() As Boolean
        Get
            QueueStatus = _blnQueueStatus
        End Get
        Set(Value As Boolean)
            _blnQueueStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the OpenConfirmationOnAutoLog column. A NULL column loads as False.
    ''' </summary>
    Public Property OpenConfirmationOnAutoLog() As Boolean
        Get
            OpenConfirmationOnAutoLog = _blnOpenConfirmationOnAutoLog
        End Get
        Set(Value As Boolean)
            _blnOpenConfirmationOnAutoLog = Value
        End Set
    End Property

    Public Property OpenSubject() As String
        Get
            OpenSubject = _strOpenSubject
        End Get
        Set(Value As String)
            _strOpenSubject = Value
        End Set
    End Property

    Public Property OpenMessage() As String
        Get
            OpenMessage = _strOpenMessage
        End Get
        Set(Value As String)
            _strOpenMessage = Value
        End Set
    End Property

    Public Property ClosedSubject() As String
        Get
            ClosedSubject = _strClosedSubject
        End Get
        Set(Value As String)
            _strClosedSubject = Value
        End Set
    End Property

    Public Property ClosedMessage() As String
        Get
            ClosedMessage = _strClosedMessage
        End Get
        Set(Value As String)
            _strClosedMessage = Value
        End Set
    End Property

    Public Property QWSubject() As String
        Get
            QWSubject = _strQWSubject
        End Get
        Set(Value As String)
            _strQWSubject = Value
        End Set
    End Property

    Public Property QWMessage() As String
        Get
            QWMessage = _strQWMessage
        End Get
        Set(Value As String)
            _strQWMessage = Value
        End Set
    End Property

    Public Property GWSubject() As String
        Get
            GWSubject = _strGWSubject
        End Get
        Set(Value As String)
            _strGWSubject = Value
        End Set
    End Property

    Public Property GWMessage() As String
        Get
            GWMessage = _strGWMessage
        End Get
        Set(Value As String)
            _strGWMessage = Value
        End Set
    End Property

    Public Property CWSubject() As String
        Get
            CWSubject = _strCWSubject
        End Get
        Set(Value As String)
            _strCWSubject = Value
        End Set
    End Property

    Public Property CWMessage() As String
        Get
            CWMessage = _strCWMessage
        End Get
        Set(Value As String)
            _strCWMessage = Value
        End Set
    End Property

    Public Property DDSubject() As String
        Get
            DDSubject = _strDDSubject
        End Get
        Set(Value As String)
            _strDDSubject = Value
        End Set
    End Property

    Public Property DDMessage() As String
        Get
            DDMessage = _strDDMessage
        End Get
        Set(Value As String)
            _strDDMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the DDAlert column. A NULL column loads as 0, so 0 cannot be told apart from
    ''' an unset value.
    ''' </summary>
    Public Property DDAlert() As Integer
        Get
            DDAlert = _intDDAlert
        End Get
        Set(Value As Integer)
            _intDDAlert = Value
        End Set
    End Property

    Public Property ESDSubject() As String
        Get
            ESDSubject = _strESDSubject
        End Get
        Set(Value As String)
            _strESDSubject = Value
        End Set
    End Property

    Public Property ESDMessage() As String
        Get
            ESDMessage = _strESDMessage
        End Get
        Set(Value As String)
            _strESDMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the ESDAlert column. A NULL column loads as 0, just like DDAlert.
    ''' </summary>
    Public Property ESDAlert() As Integer
        Get
            ESDAlert = _intESDAlert
        End Get
        Set(Value As Integer)
            _intESDAlert = Value
        End Set
    End Property


    Public Property CAASubject() As String
        Get
            CAASubject = _strCAASubject
        End Get
        Set(Value As String)
            _strCAASubject = Value
        End Set
    End Property

    Public Property CAAMessage() As String
        Get
            CAAMessage = _strCAAMessage
        End Get
        Set(Value As String)
            _strCAAMessage = Value
        End Set
    End Property

    Public Property ESubject() As String
        Get
            ESubject = _strESubject
        End Get
        Set(Value As String)
            _strESubject = Value
        End Set
    End Property

    Public Property EMessage() As String
        Get
            EMessage = _strEMessage
        End Get
        Set(Value As String)
            _strEMessage = Value
        End Set
    End Property

    Public Property ANSubject() As String
        Get
            ANSubject = _strANSubject
        End Get
        Set(Value As String)
            _strANSubject = Value
        End Set
    End Property

    Public Property ANMessage() As String
        Get
            ANMessage = _strANMessage
        End Get
        Set(Value As String)
            _strANMessage = Value
        End Set
    End Property

    Public Property AENSubject() As String
        Get
            AENSubject = _strAENSubject
        End Get
        Set(Value As String)
            _strAENSubject = Value
        End Set
    End Property

    Public Property AENMessage() As String
        Get
            AENMessage = _strAENMessage
        End Get
        Set(Value As String)
            _strAENMessage = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns True only when a tbl_Queues row matches _intQueueID. When none matches, every
    ''' property keeps whatever it held before, so callers should check the result before using
    ''' the fields. Only the first matching row is read.
    ''' </summary>
    Public Function GetQueueDetails() As Boolean

        ' Starts False and becomes True only inside the Read branch, so a query that returns no
        ' rows yields False.
        Dim blnFlag As Boolean = False
        ' The reader keeps its connection open from ExecuteReader until the Close call below, so
        ' every objRs.Item lookup must happen between those two points.
        Dim objRs As SqlDataReader
        Dim strQuery As String

        ' Every name passed to objRs.Item below must appear in this list. A missing one throws
        ' IndexOutOfRangeException at run time, not at compile time. The QueueDesc column
        ' feeds QueueDescription, so the column and property names differ here.
        strQuery = "SELECT QueueName, QueueDesc, PrimaryDisplayName, " & _
                    "PrimaryAddress, SecondaryDisplayName, SecondaryAddress, " & _
                    "PriorityStart, QueueStatus, OpenConfirmationOnAutoLog, QueueSignature, QWSubject, QWMessage, " & _
                    "GWSubject, GWMessage, CWSubject, CWMessage, DDSubject, " & _
                    "DDMessage, DDAlert, ESDSubject, ESDMessage, ESDAlert, " & _
                    "CAASubject, CAAMessage, ESubject, EMessage, ANSubject, " & _
                    "ANMessage, AENSubject, AENMessage " & _
                    "From tbl_Queues Where QueueID = " & _intQueueID

        ' CommandType.Text makes SqlHelper run strQuery as literal SQL. No Try block surrounds
        ' this call, so a bad connection string or a failed query raises its exception to the
        ' caller of GetQueueDetails rather than returning False.
        objRs = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strQuery)

        ' Read moves the reader onto the first result row and returns False when the result is
        ' empty. In that case no field assignment below runs.
        If objRs.Read() Then

            ' The flag is set before any column is copied. If a later conversion throws, the
            ' exception leaves the method and True is never returned. Fields assigned above the
            ' failing line then hold the new row's values, while the rest keep their old ones.
            blnFlag = True
            ' Concatenating with "" maps a NULL column to an empty string, so every string
            ' loaded here is non-Nothing after a successful read.
            _strQueueName = "" & objRs.Item("QueueName")
            _strQueueDescription = "" & objRs.Item("QueueDesc")
            _strPrimaryDisplayName = "" & objRs.Item("PrimaryDisplayName")
            _strPrimaryAddress = "" & objRs.Item("PrimaryAddress")
            _strSecondaryDisplayName = "" & objRs.Item("SecondaryDisplayName")
            ' Both secondary fields load as empty strings when their columns are NULL, so after a
            ' load an unset secondary sender shows up as "" rather than Nothing.
            _strSecondaryAddress = "" & objRs.Item("SecondaryAddress")
            ' Numeric and flag columns need an explicit DBNull test because CInt and CBool
            ' throw InvalidCastException on DBNull. NULL loads as 0 for integers and False for
            ' flags.
            If IsDBNull(objRs.Item("PriorityStart")) = False Then
                ' CInt rounds a fractional value to the nearest even integer, e.g. 2.5 becomes
                ' 2 and 3.5 becomes 4. It throws OverflowException for values outside the
                ' Integer range.
                _intPriorityStart = CInt(objRs.Item("PriorityStart"))
            Else
                ' Writing 0 here also overwrites a value from an earlier load. Reloading a queue
                ' whose PriorityStart column is now NULL therefore resets the property instead of
                ' leaving the old number.
                _intPriorityStart = 0
            End If
            If IsDBNull(objRs.Item("QueueStatus")) = False Then
                ' CBool gives True for any nonzero number and False for 0, so a stored 1 or -1
                ' both load as True. A column that already arrives as Boolean passes through
                ' unchanged.
                _blnQueueStatus = CBool(objRs.Item("QueueStatus"))
            Else
                _blnQueueStatus = False
            End If
            If IsDBNull(objRs.Item("OpenConfirmationOnAutoLog")) = False Then
                ' Follows the QueueStatus rule: a nonzero number or True loads as True, and 0 or
                ' False loads as False.
                _blnOpenConfirmationOnAutoLog = CBool(objRs.Item("OpenConfirmationOnAutoLog"))
            Else
                _blnOpenConfirmationOnAutoLog = False
            End If
            ' The concatenation also converts a non-string column to text, so a numeric 12 in this
            ' column would load as the string "12".
            _strQueueSignature = "" & objRs.Item("QueueSignature")
            _strQWSubject = "" & objRs.Item("QWSubject")
            _strQWMessage = "" & objRs.Item("QWMessage")
            _strGWSubject = "" & objRs.Item("GWSubject")
            _strGWMessage = "" & objRs.Item("GWMessage")
            _strCWSubject = "" & objRs.Item("CWSubject")
            _strCWMessage = "" & objRs.Item("CWMessage")
            ' The DD and ESD groups each pair a subject and a message with an integer alert
            ' column. Columns are looked up by name, so the order of these assignments need not
            ' match the SELECT list.
            _strDDSubject = "" & objRs.Item("DDSubject")
            _strDDMessage = "" & objRs.Item("DDMessage")
            If IsDBNull(objRs.Item("DDAlert")) = False Then
                ' Same handling as PriorityStart: a fractional value is rounded, so 7.5 loads as 8
                ' and 6.5 as 6, and a value outside the Integer range throws OverflowException.
                _intDDAlert = CInt(objRs.Item("DDAlert"))
            Else
                _intDDAlert = 0
            End If
            _strESDSubject = "" & objRs.Item("ESDSubject")
            _strESDMessage = "" & objRs.Item("ESDMessage")
            If IsDBNull(objRs.Item("ESDAlert")) = False Then
                _intESDAlert = CInt(objRs.Item("ESDAlert"))
            Else
                _intESDAlert = 0
            End If
            ' The CAA, E, AN and AEN pairs go through the same NULL-to-empty concatenation. A
            ' queue with no template stored for one of these gets "" for both its subject and its
            ' message.
            _strCAASubject = "" & objRs.Item("CAASubject")
            _strCAAMessage = "" & objRs.Item("CAAMessage")
            _strESubject = "" & objRs.Item("ESubject")
            _strEMessage = "" & objRs.Item("EMessage")
            _strANSubject = "" & objRs.Item("ANSubject")
            _strANMessage = "" & objRs.Item("ANMessage")
            _strAENSubject = "" & objRs.Item("AENSubject")
            _strAENMessage = "" & objRs.Item("AENMessage")

        End If
        ' Closing the reader releases the connection SqlHelper opened for it, so this must run
        ' whether or not a row was found.
        objRs.Close()
        objRs = Nothing

        Return blnFlag

    End Function

End Class
