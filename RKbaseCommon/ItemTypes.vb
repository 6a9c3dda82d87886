Partial Public Class CommonRes
    ''' <summary>What the launcher starts from a menu item: it sets the connection and the item's
    ''' properties, then calls Execute.</summary>
    Public Interface IRKbaseItemObject
        Property Connection As Object
        ReadOnly Property ItemProperties As RKbaseDictionary
        Sub Execute()
    End Interface

    ''' <summary>The Tag of a module node in the launcher's tree.</summary>
    Public Class ModuleData
        Public Description As String
        Public Right As String
        Public mType As Integer
        Public HelpIndex As String
        Public [Module] As String
    End Class

    ''' <summary>The item handed to a posting method of CustCommon.Postings.</summary>
    Public Class PostingItem
        Implements IRKbaseItemObject
        Private ReadOnly mProperties As New RKbaseDictionary

        Public Property Connection As Object Implements IRKbaseItemObject.Connection

        Public ReadOnly Property ItemProperties As RKbaseDictionary Implements IRKbaseItemObject.ItemProperties
            Get
                Return mProperties
            End Get
        End Property

        ''' <summary>A posting item is run by its posting method, not executed.</summary>
        Public Sub Execute() Implements IRKbaseItemObject.Execute
        End Sub
    End Class

    ''' <summary>The client whose files and settings the launcher uses (the Client, else the Company setting).</summary>
    Public Class RKBaseClient
        Public ReadOnly Name As String

        Public Sub New(ByVal clientName As String)
            Name = clientName
        End Sub
    End Class

    ''' <summary>The signed-in user.</summary>
    Public Class RKbaseUser
        Public UserUCode As Integer
        Public UserName As String
        Public UserFullName As String
        Public UserGroupUCode As Integer
        Public UserGroupName As String
        ''' <summary>The group's GroupConfigurationRight: "Y" for administrators.</summary>
        Public UserRights As String
        Public Password As String
        Public Salt As String
        Public EmployeeID As String
        Public EmployeeFullName As String
    End Class
End Class

''' <summary>A program the launcher hands its window to, such as the start screen.</summary>
Public Interface IRKbaseAction
    Function DoAction(ByVal text As String, ByVal mainForm As Form) As Form
End Interface

''' <summary>The message counter's warning manager of CustCommon.dll.</summary>
Public Interface IWarningMgr
    Sub ShowUI()
    Event StatusChanged(ByVal count As Integer)
End Interface
