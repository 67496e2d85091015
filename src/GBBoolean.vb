''' <summary>
''' Wraps a Boolean that defaults to True and raises ValueChanged on every assignment, including
''' assignments from the constructor and from the SQL loaders. It converts the value to a SQL
''' literal that depends on the driver type, and converts database values back through
''' GGBasic.GetDBValue.
''' </summary>
<Serializable()> _
Public Class GBBoolean

    ' Default value
    Private mvarValue As Boolean = True

    ''' <summary>
    ''' NonSerialized keeps subscribers out of the serialized state, so a deserialized instance
    ''' starts with no handlers.
    ''' </summary>
    <NonSerialized()> Public Event ValueChanged As EventHandler

    ' ---------------------------------------------------------------------------------------------
    ' Properties
    ' ---------------------------------------------------------------------------------------------
    Public Property Value() As Boolean
        Get
            Return mvarValue
        End Get
        Set(ByVal Value As Boolean)
            mvarValue = Value
            ' The event is raised even when the new value equals the old one.
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ' ---------------------------------------------------------------------------------------------
    ' Constructors
    ' ---------------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal value As Boolean)
        MyBase.New()

        ' Going through the property raises ValueChanged, but no handler can be attached yet
        ' inside the constructor.
        Me.Value = value
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' Public
    ' ---------------------------------------------------------------------------------------------
    ' Conversion function
    Public Overloads Shared Function VBtoSQL(ByVal Value As Boolean, ByVal BaseType As EDBDriverType) As String
        ' SQL Server gets the numeric literals 1 and 0, while every other driver gets TRUE and
        ' FALSE.
        If BaseType = EDBDriverType.EDBDTSQLServer Then
            If Value Then
                VBtoSQL = "1"
            Else
                VBtoSQL = "0"
            End If
        Else
            If Value Then
                VBtoSQL = "TRUE"
            Else
                VBtoSQL = "FALSE"
            End If
        End If
    End Function

    Public Overloads Function VBtoSQL(ByVal BaseType As EDBDriverType) As String
        VBtoSQL = VBtoSQL(Value, BaseType)
    End Function

    Public Shared Function ConvertFromSQL(ByVal SQLValue As Object) As Boolean
        Dim mValue As Object
        mValue = GGBasic.GetDBValue(SQLValue)
        ' A Nothing from GetDBValue reads as False, not as the True default.
        If mValue Is Nothing Then
            Return False

        Else
            Return CBool(mValue)
        End If
    End Function

    Public Overloads Sub SQLToVB(ByVal SQLValue As Object)
        Value = ConvertFromSQL(SQLValue)
    End Sub

    ''' <summary>
    ''' BaseType is ignored, so the result matches the Sub overload.
    ''' </summary>
    Public Overloads Function SQLToVB(ByVal SQLValue As Object, ByVal BaseType As EDBDriverType) As Boolean
        Value = ConvertFromSQL(SQLValue)
        SQLToVB = Value
    End Function
End Class
