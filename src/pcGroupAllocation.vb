'**********************************************************************************************************
' Class Name: pcGroupAllocation
'
' Purpose: This class will provide the interface for the differnt components of the GroupAllocation component
'***********************************************************************************************************
Public Class pcGroupAllocation
    Protected mParameters() As pcParameter
    Private mIsAvailable As Boolean = False
    Private dllObject As pmInterface.IpmGroupAllocation = Nothing

    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' When no allocation component is loaded, the name falls back to the localized "none" text
    ''' instead of Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property Name() As String
        Get
            Name = Nothing
            If dllObject Is Nothing Then
                Name = pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_NONE
            Else
                Name = dllObject.Name
            End If
        End Get
    End Property
    ''' <summary>
    ''' Uses the same fallback as Name, so a missing component shows the "none" text as its
    ''' description as well.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Description = Nothing
            If dllObject Is Nothing Then
                Description = pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_NONE
            Else
                Description = dllObject.Descr
            End If
        End Get
    End Property

    ''' <summary>
    ''' Raised for a missing allocation file. Message formats the stored file name into a localized
    ''' error text each time it is read. The parameterless constructor leaves that name empty.
    ''' </summary>
    <Serializable()> _
    Public Class DLLNameNotFoundException
        Inherits Exception

        ' Member Variables to track details
        Private dllFileName As String = String.Empty

        Public Sub New()
            MyBase.new()
        End Sub

        ''' <summary>
        ''' Only the file name is kept and the base message is not set, so the visible text comes
        ''' from the overridden Message.
        ''' </summary>
        Public Sub New(ByVal dllName As String)
            dllFileName = dllName
        End Sub

        Public Overrides ReadOnly Property Message As String
            Get
                Return String.Format(pmResources.Properties.Resources.ERROR_GROUP_ALLOCATION_STRATEGY_FILE_DOES_NOT_EXIST, dllFileName)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Follows the same pattern as DLLNameNotFoundException, but it is for a file that does not
    ''' provide the group-allocation interface and uses a different message resource.
    ''' </summary>
    <Serializable()>
    Public Class DLLNameInvalidException
        Inherits Exception

        ' Member Variables to track details
        Private dllFileName As String = String.Empty

        Public Sub New()
            MyBase.new()
        End Sub

        Public Sub New(ByVal dllName As String)
            dllFileName = dllName
        End Sub

        Public Overrides ReadOnly Property Message As String
            Get
                Return String.Format(pmResources.Properties.Resources.ERROR_NOT_GROUP_ALLOCATION_STRATEGY_INTERFACE, dllFileName)
            End Get
        End Property
    End Class
End Class
