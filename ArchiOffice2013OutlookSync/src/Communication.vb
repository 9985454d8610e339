' Holds one communication entry of a contact address and writes it out through
' clsArchiOfficeHelper. Both constructors give the entry a fresh communication_id and mark it
' BoNew; the second also fills in the description, the owning ids and the type. save creates or
' updates the entry according to MyState. It has no error handling of its own, so exceptions go to
' the caller, and Address.save collects them per entry.
Imports System.ComponentModel


Public Class Communication

    Private _communication_id As System.Guid
    Private _ol_client_id As Integer
    Private _description As String = String.Empty
    Private _extension As String = String.Empty
    Private _communication_type_id As System.Guid
    Private _sort_order As Integer
    Private _shuffle As Integer
    Private _address_id As System.Guid
    Private _contact_id As System.Guid
    Private _system_type_id As Integer
    Private _qblinkid As String = String.Empty
    ''' <summary>
    ''' BoNew makes save create the entry, and Dirty makes it update only the description. Any other
    ''' state makes save do nothing.
    ''' </summary>
    Public MyState As BoState
    ''' <summary>
    ''' Filled from the type number in the second constructor and passed to the create call next to
    ''' system_type_id.
    ''' </summary>
    Private _ItemImage As Int32

    Public Property ItemImage() As Int32
        Get
            Return Me._ItemImage
        End Get
        Set(ByVal Value As Int32)
            Me._ItemImage = Value
        End Set
    End Property

    Public Property communication_id() As System.Guid
        Get
            Return Me._communication_id
        End Get
        Set(ByVal Value As System.Guid)
            Me._communication_id = Value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal Value As Integer)
            Me._ol_client_id = Value
        End Set
    End Property

    Public Property description() As String
        Get
            Return Me._description
        End Get
        Set(ByVal Value As String)
            Me._description = Value
        End Set
    End Property

    Public Property extension() As String
        Get
            Return Me._extension
        End Get
        Set(ByVal Value As String)
            Me._extension = Value
        End Set
    End Property

    Public Property communication_type_id() As System.Guid
        Get
            Return Me._communication_type_id
        End Get
        Set(ByVal Value As System.Guid)
            Me._communication_type_id = Value
        End Set
    End Property

    Public Property sort_order() As Integer
        Get
            Return Me._sort_order
        End Get
        Set(ByVal Value As Integer)
            Me._sort_order = Value
        End Set
    End Property

    Public Property shuffle() As Integer
        Get
            Return Me._shuffle
        End Get
        Set(ByVal Value As Integer)
            Me._shuffle = Value
        End Set
    End Property

    Public Property address_id() As System.Guid
        Get
            Return Me._address_id
        End Get
        Set(ByVal Value As System.Guid)
            Me._address_id = Value
        End Set
    End Property

    Public Property contact_id() As System.Guid
        Get
            Return Me._contact_id
        End Get
        Set(ByVal Value As System.Guid)
            Me._contact_id = Value
        End Set
    End Property

    Public Property system_type_id() As Integer
        Get
            Return Me._system_type_id
        End Get
        Set(ByVal Value As Integer)
            Me._system_type_id = Value
        End Set
    End Property

    Public Property qblinkid() As String
        Get
            Return Me._qblinkid
        End Get
        Set(ByVal Value As String)
            Me._qblinkid = Value
        End Set
    End Property

    Public Sub New()
        communication_id = System.Guid.NewGuid()
        MyState = BoState.BoNew
    End Sub

    ''' <summary>
    ''' sys_type is copied into both system_type_id and ItemImage, so the two hold the same number;
    ''' for example, sys_type 3 puts 3 in both. ol_client_id and sort_order stay 0 unless they are
    ''' set afterwards.
    ''' </summary>
    Public Sub New(ByVal contact_id As System.Guid, ByVal address_id As System.Guid, ByVal sys_type As Int16, ByVal desc As String)
        communication_id = System.Guid.NewGuid()
        Me.MyState = BoState.BoNew

        Me.description = desc
        Me.address_id = address_id
        Me.contact_id = contact_id
        Me.system_type_id = sys_type
        ItemImage = sys_type
    End Sub


    Public Function save() As Int16
        ' The decision rests only on MyState; nothing here changes MyState after a write.
        If Me.MyState = BoState.BoNew Then

            ' The create call carries every identifying field, so contact_id, address_id and
            ' system_type_id must be set before the first save.
            clsArchiOfficeHelper.gf_CreateCommunication(communication_id, description, contact_id, ol_client_id, ItemImage, address_id, _
                                                                      system_type_id, sort_order)

        ElseIf Me.MyState = BoState.Dirty Then
            ' An update writes only the description. Changes to the type, order or owner ids of an
            ' entry that is already saved are not sent.
            clsArchiOfficeHelper.gf_UpdateCommunication(communication_id, description)
        End If

        ' Returns 1 in every case that does not throw.
        Return 1
    End Function
End Class
