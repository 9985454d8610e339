' Holds one contact address as plain properties, together with its list of Communication entries,
' and writes both out through clsArchiOfficeHelper. The constructor gives each new address a fresh
' address_id and marks it BoNew. save then picks a create or an update call from MyState, and
' afterwards saves each child communication in list order. Failures in the child saves are
' collected into one text and reported through a single error event once the loop ends. A failure
' in the address write itself is not caught here, so it leaves the children unsaved and reaches
' the caller.
Imports System.ComponentModel


Public Class Address
    Inherits clsAOGeneral

    Private _mailing_flag As Integer
    Private _contact_id As System.Guid
    Private _ol_client_id As Integer
    Private _tab_number As Integer
    Private _address_id As System.Guid
    Private _address1 As String = String.Empty
    Private _modify_date As System.DateTime
    Private _billing_flag As Integer
    Private _zip As String = String.Empty
    Private _city As String = String.Empty
    Private _tab_name As String = String.Empty
    Private _create_date As System.DateTime
    Private _address2 As String = String.Empty
    Private _directory_flag As Integer
    Private _sync_flag As Integer
    Private _first_name As String = String.Empty
    Private _last_name As String = String.Empty
    Private _middle_initial As String = String.Empty
    Private _company_name As String = String.Empty
    Private _created_by_id As System.Guid
    Private _modified_by_id As System.Guid
    Private _salutation As String = String.Empty
    Private _country As String = String.Empty
    Private _state As String = String.Empty
    Private _qblinkid As String = String.Empty
    ''' <summary>
    ''' Child entries that save processes in list order. The list starts empty, so a new address has
    ''' no communications until the caller adds them.
    ''' </summary>
    Public Communication As New List(Of Communication)
    ''' <summary>
    ''' Chooses what save writes. BoNew creates the address and Dirty updates it. Any other state
    ''' writes nothing for the address itself, but its communications are still saved.
    ''' </summary>
    Public MyState As BoState

    ''' <summary>
    ''' The id is made here, so it exists before the first save and can be handed to Communication
    ''' entries built for this address.
    ''' </summary>
    Public Sub New()
        address_id = System.Guid.NewGuid()
        MyState = BoState.BoNew
    End Sub


    Public Property mailing_flag() As Integer
        Get
            Return Me._mailing_flag
        End Get
        Set(ByVal Value As Integer)
            Me._mailing_flag = Value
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

    Public Property ol_client_id() As Integer
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal Value As Integer)
            Me._ol_client_id = Value
        End Set
    End Property

    Public Property tab_number() As Integer
        Get
            Return Me._tab_number
        End Get
        Set(ByVal Value As Integer)
            Me._tab_number = Value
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

    Public Property address1() As String
        Get
            Return Me._address1
        End Get
        Set(ByVal Value As String)
            Me._address1 = Value
        End Set
    End Property

    Public Property modify_date() As System.DateTime
        Get
            Return Me._modify_date
        End Get
        Set(ByVal Value As System.DateTime)
            Me._modify_date = Value
        End Set
    End Property

    Public Property billing_flag() As Integer
        Get
            Return Me._billing_flag
        End Get
        Set(ByVal Value As Integer)
            Me._billing_flag = Value
        End Set
    End Property

    Public Property zip() As String
        Get
            Return Me._zip
        End Get
        Set(ByVal Value As String)
            Me._zip = Value
        End Set
    End Property

    Public Property city() As String
        Get
            Return Me._city
        End Get
        Set(ByVal Value As String)
            Me._city = Value
        End Set
    End Property

    Public Property tab_name() As String
        Get
            Return Me._tab_name
        End Get
        Set(ByVal Value As String)
            Me._tab_name = Value
        End Set
    End Property

    Public Property create_date() As System.DateTime
        Get
            Return Me._create_date
        End Get
        Set(ByVal Value As System.DateTime)
            Me._create_date = Value
        End Set
    End Property

    Public Property address2() As String
        Get
            Return Me._address2
        End Get
        Set(ByVal Value As String)
            Me._address2 = Value
        End Set
    End Property

    Public Property directory_flag() As Integer
        Get
            Return Me._directory_flag
        End Get
        Set(ByVal Value As Integer)
            Me._directory_flag = Value
        End Set
    End Property

    Public Property sync_flag() As Integer
        Get
            Return Me._sync_flag
        End Get
        Set(ByVal Value As Integer)
            Me._sync_flag = Value
        End Set
    End Property

    Public Property first_name() As String
        Get
            Return Me._first_name
        End Get
        Set(ByVal Value As String)
            Me._first_name = Value
        End Set
    End Property

    Public Property last_name() As String
        Get
            Return Me._last_name
        End Get
        Set(ByVal Value As String)
            Me._last_name = Value
        End Set
    End Property

    Public Property middle_initial() As String
        Get
            Return Me._middle_initial
        End Get
        Set(ByVal Value As String)
            Me._middle_initial = Value
        End Set
    End Property

    Public Property company_name() As String
        Get
            Return Me._company_name
        End Get
        Set(ByVal Value As String)
            Me._company_name = Value
        End Set
    End Property

    Public Property created_by_id() As System.Guid
        Get
            Return Me._created_by_id
        End Get
        Set(ByVal Value As System.Guid)
            Me._created_by_id = Value
        End Set
    End Property

    Public Property modified_by_id() As System.Guid
        Get
            Return Me._modified_by_id
        End Get
        Set(ByVal Value As System.Guid)
            Me._modified_by_id = Value
        End Set
    End Property

    Public Property salutation() As String
        Get
            Return Me._salutation
        End Get
        Set(ByVal Value As String)
            Me._salutation = Value
        End Set
    End Property

    Public Property country() As String
        Get
            Return Me._country
        End Get
        Set(ByVal Value As String)
            Me._country = Value
        End Set
    End Property

    Public Property state() As String
        Get
            Return Me._state
        End Get
        Set(ByVal Value As String)
            Me._state = Value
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

    ''' <summary>
    ''' Writes the address first and then its communications. If the address write throws, the
    ''' method stops and no communication is attempted.
    ''' </summary>
    Public Function save() As Int16
        ' The 1-based position of the entry being saved. It is used in the error text; the progress
        ' value is the number of entries done.
        Dim i_add_no As Integer = 1
        If Me.MyState = BoState.BoNew Then
            ' A create sends contact_id, the tab fields, sync_flag and mailing_flag along with the
            ' name and location fields.
            clsArchiOfficeHelper.gf_CreateContactAddress(address_id, contact_id, salutation, first_name, middle_initial, last_name, company_name, address1, address2, city, zip, state, country, _
                                                                tab_name, tab_number, sync_flag, mailing_flag)
        ElseIf Me.MyState = BoState.Dirty Then
            ' An update sends only the name and location fields. contact_id, tab_name, tab_number,
            ' sync_flag and mailing_flag are not passed, so later changes to them are not written
            ' by this path.
            clsArchiOfficeHelper.gf_UpdateContactAddress(address_id, salutation, first_name, middle_initial, last_name, company_name, address1, address2, city, zip, state, _
                                                                    country)
        End If
        ' Starts as Nothing. VB string concatenation treats Nothing as empty, so the first failure
        ' simply starts the text.
        Dim s_exception As String = Nothing
        For Each single_com As Communication In Me.Communication
            ' Each communication is tried on its own, so one failing save does not stop the rest.
            Try
                ' An entry with an empty or Nothing description is skipped without a write, but it
                ' still counts toward the position and the progress below.
                If Not String.IsNullOrEmpty(single_com.description) Then
                    single_com.save()
                End If
            Catch ex As Exception
                s_exception = s_exception & " Contact Name:" & first_name & Environment.NewLine & " Address No:" & i_add_no.ToString() & Environment.NewLine & " Excption Dtl: " & ex.ToString()
            End Try
            i_add_no = i_add_no + 1
            ' Example: with three communications the progress values are 1, 2 and 3 of 3, even
            ' when the second was skipped for an empty description.
            AOOutlookSyncInPrograss(first_name & "AddressTab" & Me.tab_name & " Communication :", Me.Communication.Count, i_add_no - 1)
        Next

        If Not String.IsNullOrEmpty(s_exception) Then
            ' All collected failures go out as one event after the loop, with Contact.Save passed
            ' as the source name.
            OnAOOutlookErrorEvnt("Contact.Save", New AOOutlookErrArgs(s_exception))
        End If
        ' The result is 1 whether or not any communication failed; failures show only through the
        ' error event.
        Return 1

    End Function
End Class
