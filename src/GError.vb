' Holds one error record: a localized message found by domain and code, a severity, the class and
' method that raised it, and free-text and numeric details. Each Init method fills the record and
' writes it to a trace source shared by all instances, created on first use, when that trace level
' is enabled. Clone and CopyTo duplicate a record, and the database codes let callers test
' ErrNumber for duplicate-key and foreign-key failures.
Imports GBasicCS
Imports System.Diagnostics

Public Class GError
    Public Method As String
    Public [Class] As String
    Public Info As String
    Public MoreDetails As String

    ''' <summary>
    ''' The domain value under which database messages are looked up.
    ''' </summary>
    Public Enum EDatabaseMessage
        EDatabase = GDeclaration.EGBDomain.EGBDGMDB
    End Enum

    ''' <summary>
    ''' Codes of the database domain, also passed as ErrNumber, which IsDuplicateKeyError and
    ''' IsForeignKeyViolationError read. GMDBAbstractAdo's own codes 0, 7, 10 and 14 share the
    ''' domain.
    ''' </summary>
    Public Enum EDatabase
        EDB_ERROR_OTHER = 1
        EDB_WARNING_TABLE_NOT_FOUND = 2
        EDB_WARNING_INDEX_EXISTS = 3
        EDB_WARNING_RELATED_RECORDS = 4
        EDB_WARNING_CONSTRAINT_ERROR = 5
        EDB_WARNING_DEADLOCK_QUERY = 6
        EDB_WARNING_QUERY_CANCELED = 8
    End Enum

    Private mvarErrNumber As Integer
    Private mvarLevel As GDeclaration.EErrorLevel
    Private mvarMessage As GMessage
    Private mvarSystem As String
    Private Shared _trace As GBasicCS.GTrace = Nothing


    Public Overrides Function ToString() As String
        ' The fields appear as the message, Info, System, the number in parentheses, Class, Method
        ' and then MoreDetails.
        Return String.Format("{0} Info:{1} System:{2} ({3}) Class:{4} Method:{5} {6}",
                             message, Info, mvarSystem, ErrNumber,
                             [Class], Method, MoreDetails)
    End Function

    ''' <summary>
    ''' Only code 3 counts, and the test reads ErrNumber, not the message code given to Init.
    ''' </summary>
    Public ReadOnly Property IsDuplicateKeyError() As Boolean
        Get
            Return ErrNumber = EDatabase.EDB_WARNING_INDEX_EXISTS
        End Get
    End Property

    Public ReadOnly Property IsForeignKeyViolationError() As Boolean
        Get
            'can be deleted or update table violating a foreign key
            'example: tblValidTickets <-- tblTickets
            Return ErrNumber = EDatabase.EDB_WARNING_RELATED_RECORDS Or ErrNumber = EDatabase.EDB_WARNING_CONSTRAINT_ERROR
        End Get
    End Property

    Public Property Level() As GDeclaration.EErrorLevel
        Get
            Level = mvarLevel
        End Get
        Set(ByVal Value As GDeclaration.EErrorLevel)
            mvarLevel = Value
        End Set
    End Property

    Public ReadOnly Property ErrNumber() As Integer
        Get
            ErrNumber = mvarErrNumber
        End Get
    End Property

    Public ReadOnly Property System() As String
        Get
            System = mvarSystem
        End Get
    End Property

    Public ReadOnly Property message() As GMessage
        Get
            message = mvarMessage
        End Get
    End Property

    ''' <summary>
    ''' Replaces the message with the one MM finds for the domain and code in the GBI language, and
    ''' uses French when no language is set. ErrDescription becomes System. Logging always uses
    ''' trace level Error, whatever lLevel is.
    ''' </summary>
    Public Sub Init(ByRef MM As GMMessage, ByVal lDomain As Integer, ByVal lCode As Integer,
                    ByVal lLevel As GDeclaration.EErrorLevel, ByVal lClass As String, ByVal lMethod As String,
                    Optional ByVal lInfo As String = "", Optional ByVal ErrDescription As String = "",
                    Optional ByVal ErrNumber As Integer = 0, Optional ByVal lMoreDetails As String = "")
        mvarLevel = lLevel
        [Class] = lClass
        Method = lMethod
        Info = lInfo
        mvarSystem = ErrDescription
        mvarErrNumber = ErrNumber
        MoreDetails = lMoreDetails

        If GBI.Language = "" Then
            mvarMessage = MM.FindMessageObject(lDomain, lCode, "French")
        Else
            mvarMessage = MM.FindMessageObject(lDomain, lCode, GBI.Language)
        End If

        LogError(GBasicCS.TraceLevel.Error)
    End Sub

    ''' <summary>
    ''' Keeps the current message object and overwrites only its text, which relies on the
    ''' constructor having created one.
    ''' </summary>
    Public Sub InitWithString(ByRef message As String, ByVal lLevel As GDeclaration.EErrorLevel, ByVal lClass As String, ByVal lMethod As String, ByVal lInfo As String, Optional ByVal lSystem As String = "", Optional ByVal ErrNumber As Integer = 0, Optional ByVal lMoreDetails As String = "")
        mvarLevel = lLevel
        Me.Class = lClass
        Me.Method = lMethod
        Info = lInfo
        mvarSystem = lSystem
        mvarErrNumber = ErrNumber
        MoreDetails = lMoreDetails
        mvarMessage.Message = message

        LogError(GBasicCS.TraceLevel.Error)
    End Sub

    ''' <summary>
    ''' Critical maps to EELFATAL and every other trace level to EELWarning. The record is logged at
    ''' the given level, with the number and details reset.
    ''' </summary>
    Public Sub InitWithStringAndLog(ByVal lLevel As GBasicCS.TraceLevel, ByVal message As String, ByVal className As String, ByVal methodName As String, ByVal lInfo As String, Optional ByVal lSystem As String = "")
        mvarLevel = If(lLevel = GBasicCS.TraceLevel.Critical, GDeclaration.EErrorLevel.EELFATAL, GDeclaration.EErrorLevel.EELWarning)

        Me.Class = className
        Me.Method = methodName
        Me.Info = lInfo
        mvarSystem = lSystem
        mvarErrNumber = 0
        MoreDetails = ""
        mvarMessage.Message = message

        LogError(lLevel)
    End Sub

    Public Function Clone() As GError
        Dim err As GError = New GError

        Return CopyTo(err)
    End Function

    ''' <summary>
    ''' Copies every field onto errClone and returns it, taking the message through its Clone
    ''' method.
    ''' </summary>
    Public Function CopyTo(ByVal errClone As GError) As GError
        errClone.mvarErrNumber = mvarErrNumber
        errClone.mvarLevel = mvarLevel
        errClone.mvarMessage = message.Clone
        errClone.mvarSystem = mvarSystem
        errClone.Method = Method
        errClone.Class = [Class]
        errClone.Info = Info
        errClone.MoreDetails = MoreDetails
        Return errClone
    End Function

    Public Sub New()
        mvarMessage = New GMessage
    End Sub

    Public Shared ReadOnly Property Trace() As GTrace
        Get
            If _trace Is Nothing Then
                _trace = GTrace.GetTrace(TraceSourceEnum.GBasicSourceError, True)
            End If
            Return _trace
        End Get
    End Property

    ''' <summary>
    ''' Example: process App, message Not found, empty System, number 3, Info T, Class C and Method
    ''' M give App: Not found (3) &lt;T&gt; &lt;C&gt; &lt;M&gt; followed by MoreDetails. A non-empty
    ''' System is inserted after the message, preceded by a dash.
    ''' </summary>
    Private Sub LogError(ByVal trLevel As GBasicCS.TraceLevel)
        If Trace.IsTraceEnabled(trLevel) Then
            Dim sMessage As String = Process.GetCurrentProcess().ProcessName & ": " & mvarMessage.Message
            If Not String.IsNullOrEmpty(mvarSystem) Then
                sMessage = sMessage & " - " & mvarSystem
            End If

            sMessage = sMessage & " (" & ErrNumber & ") <" & Info & "> <" & [Class] & "> <" & Method & "> " & MoreDetails
            Trace.Print(trLevel, sMessage)
        End If
    End Sub
End Class
