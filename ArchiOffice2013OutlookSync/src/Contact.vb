' Holds one contact, with its name, company and account fields and a list of Address entries, and
' writes the whole tree out through clsArchiOfficeHelper. save writes the contact according to
' MyState and then saves each address, which in turn saves its communications, so one call
' cascades down all three levels. The display name is not read from storage; it is built from a
' shared name format that is read from the preferences tables and cached for every contact.
' Failures below the contact are gathered and reported through a single error event, and progress
' is reported as each address completes.
Imports System.ComponentModel


Public Class Contact
    Inherits clsAOGeneral

    Private _contact_name As String = String.Empty
    Private _ol_client_id As Integer
    Private _company_name As String = String.Empty
    Private _contact_id As System.Guid
    Private _category As String = String.Empty
    Private _user_id As System.Guid
    Private _account_number As String = String.Empty
    Private _job_title As String = String.Empty
    Private _clc_primarycommunication As String = String.Empty
    Private _first_name As String = String.Empty
    Private _last_name As String = String.Empty
    Private _salutation As String = String.Empty
    Private _name_suffix As String = String.Empty
    Private _middle_initial As String = String.Empty
    Private _clc_flag_active As Double
    Private _clc_flag_sync As Double
    Private _flag_lock As Double
    Private _clc_contact_name_display As String = String.Empty
    Private _clc_sync_method As String = String.Empty
    Private _misc_comments As String = String.Empty
    Private _misc_keywords As String = String.Empty
    Private _create_date As System.DateTime
    Private _modify_date As System.DateTime
    Private _created_by_id As System.Guid
    Private _modified_by_id As System.Guid
    Private _clc_flag_billing As String = String.Empty
    Private _qb_id As String = String.Empty
    Private _clc_account_balance As Double
    Private _contact_type As String = String.Empty
    Private _old_fmp_id As System.Guid
    Private _qblinkid As String = String.Empty
    Private _clc_primary_communication As String = String.Empty
    Private _clc_retainer_balance As Double
    Private _sort_order As Integer
    Private _contact_check_box_id As System.Guid
    Private _is_selected As Integer
    Private _is_visible As Integer
    Private _vl_values_id As System.Guid

    ''' <summary>
    ''' Child addresses that save processes in list order. Each address decides for itself whether
    ''' to create or update.
    ''' </summary>
    Public Addresses As New List(Of Address)
    ''' <summary>
    ''' BoNew makes save create the contact and Dirty makes it update. Any other state skips the
    ''' contact write but still saves the addresses.
    ''' </summary>
    Public MyState As BoState

    ''' <summary>
    ''' Gives a new contact its own contact_id; MyState is not assigned here.
    ''' </summary>
    Public Sub New()
        contact_id = System.Guid.NewGuid()
    End Sub
    Public Sub New(ByVal id As Guid)
    End Sub

    Public Property contact_name() As String
        Get
            Return Me._contact_name
        End Get
        Set(ByVal Value As String)
            Me._contact_name = Value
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

    Public Property company_name() As String
        Get
            Return Me._company_name
        End Get
        Set(ByVal Value As String)
            Me._company_name = Value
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

    Public Property category() As String
        Get
            Return Me._category
        End Get
        Set(ByVal Value As String)
            Me._category = Value
        End Set
    End Property

    Public Property user_id() As System.Guid
        Get
            Return Me._user_id
        End Get
        Set(ByVal Value As System.Guid)
            Me._user_id = Value
        End Set
    End Property


    Public Property account_number() As String
        Get
            Return Me._account_number
        End Get
        Set(ByVal Value As String)
            Me._account_number = Value
        End Set
    End Property

    Public Property job_title() As String
        Get
            Return Me._job_title
        End Get
        Set(ByVal Value As String)
            Me._job_title = Value
        End Set
    End Property

    Public Property clc_primarycommunication() As String
        Get
            Return Me._clc_primarycommunication
        End Get
        Set(ByVal Value As String)
            Me._clc_primarycommunication = Value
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

    Public Property salutation() As String
        Get
            Return Me._salutation
        End Get
        Set(ByVal Value As String)
            Me._salutation = Value
        End Set
    End Property

    Public Property name_suffix() As String
        Get
            Return Me._name_suffix
        End Get
        Set(ByVal Value As String)
            Me._name_suffix = Value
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

    Public Property clc_flag_active() As Double
        Get
            Return Me._clc_flag_active
        End Get
        Set(ByVal Value As Double)
            Me._clc_flag_active = Value
        End Set
    End Property

    Public Property clc_flag_sync() As Double
        Get
            Return Me._clc_flag_sync
        End Get
        Set(ByVal Value As Double)
            Me._clc_flag_sync = Value
        End Set
    End Property

    Public Property flag_lock() As Double
        Get
            Return Me._flag_lock
        End Get
        Set(ByVal Value As Double)
            Me._flag_lock = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter ignores the stored value and builds the text on each read from contactformat and
    ''' the current name fields. The setter only stores into the backing field.
    ''' </summary>
    Public Property clc_contact_name_display() As String
        Get
            Try


                ' The first read of contactformat may run a database query. If the format is
                ' Nothing, the Replace calls below throw and the catch returns an empty string. An
                ' empty format also gives an empty result.
                Dim s_con_frmt As String = contactformat
                If Not String.IsNullOrEmpty(s_con_frmt) Then
                    s_con_frmt = s_con_frmt.Replace("<", "{").Replace(">", "}")
                End If
                If String.IsNullOrEmpty(Me.first_name) Then
                    s_con_frmt = s_con_frmt.Replace("{firstname}", "")
                Else
                    ' Example: the format {firstname} {middle-initial} {lastname} with first Sam,
                    ' an empty middle initial and last Ortiz gives Sam  Ortiz, with two spaces,
                    ' because the empty middle initial keeps both of its surrounding spaces.
                    s_con_frmt = s_con_frmt.Replace("{firstname}", Me.first_name)
                    ' The first character of first_name becomes the initial. The Char is converted
                    ' to a String for Replace.
                    s_con_frmt = s_con_frmt.Replace("{first-initial}", Me.first_name.ToCharArray()(0))
                End If
                If String.IsNullOrEmpty(Me.last_name) Then
                    s_con_frmt = s_con_frmt.Replace("{lastname}", "")
                Else
                    s_con_frmt = s_con_frmt.Replace("{lastname}", Me.last_name)
                    ' The initial comes from the first character of last_name, in the same way as
                    ' the first initial.
                    s_con_frmt = s_con_frmt.Replace("{last-initial}", Me.last_name.ToCharArray()(0))
                End If
                ' The middle-initial token is always replaced, with an empty string when
                ' middle_initial is empty or Nothing.
                s_con_frmt = s_con_frmt.Replace("{middle-initial}", If(String.IsNullOrEmpty(Me.middle_initial), "", Me.middle_initial))
                Return s_con_frmt

            Catch ex As Exception
                ' Any failure while building the text gives an empty display name instead of an
                ' exception.
                Return String.Empty
            End Try
        End Get
        Set(ByVal Value As String)
            Me._clc_contact_name_display = Value
        End Set
    End Property

    Public Property clc_sync_method() As String
        Get
            Return Me._clc_sync_method
        End Get
        Set(ByVal Value As String)
            Me._clc_sync_method = Value
        End Set
    End Property

    Public Property misc_comments() As String
        Get
            Return Me._misc_comments
        End Get
        Set(ByVal Value As String)
            Me._misc_comments = Value
        End Set
    End Property

    Public Property misc_keywords() As String
        Get
            Return Me._misc_keywords
        End Get
        Set(ByVal Value As String)
            Me._misc_keywords = Value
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

    Public Property modify_date() As System.DateTime
        Get
            Return Me._modify_date
        End Get
        Set(ByVal Value As System.DateTime)
            Me._modify_date = Value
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

    Public Property clc_flag_billing() As String
        Get
            Return Me._clc_flag_billing
        End Get
        Set(ByVal Value As String)
            Me._clc_flag_billing = Value
        End Set
    End Property

    Public Property qb_id() As String
        Get
            Return Me._qb_id
        End Get
        Set(ByVal Value As String)
            Me._qb_id = Value
        End Set
    End Property

    Public Property clc_account_balance() As Double
        Get
            Return Me._clc_account_balance
        End Get
        Set(ByVal Value As Double)
            Me._clc_account_balance = Value
        End Set
    End Property

    Public Property contact_type() As String
        Get
            Return Me._contact_type
        End Get
        Set(ByVal Value As String)
            Me._contact_type = Value
        End Set
    End Property

    Public Property old_fmp_id() As System.Guid
        Get
            Return Me._old_fmp_id
        End Get
        Set(ByVal Value As System.Guid)
            Me._old_fmp_id = Value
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

    Public Property clc_primary_communication() As String
        Get
            Return Me._clc_primary_communication
        End Get
        Set(ByVal Value As String)
            Me._clc_primary_communication = Value
        End Set
    End Property

    Public Property clc_retainer_balance() As Double
        Get
            Return Me._clc_retainer_balance
        End Get
        Set(ByVal Value As Double)
            Me._clc_retainer_balance = Value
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

    Public Property contact_check_box_id() As System.Guid
        Get
            Return Me._contact_check_box_id
        End Get
        Set(ByVal Value As System.Guid)
            Me._contact_check_box_id = Value
        End Set
    End Property

    Public Property is_selected() As Integer
        Get
            Return Me._is_selected
        End Get
        Set(ByVal Value As Integer)
            Me._is_selected = Value
        End Set
    End Property

    Public Property is_visible() As Integer
        Get
            Return Me._is_visible
        End Get
        Set(ByVal Value As Integer)
            Me._is_visible = Value
        End Set
    End Property

    Public Property vl_values_id() As System.Guid
        Get
            Return Me._vl_values_id
        End Get
        Set(ByVal Value As System.Guid)
            Me._vl_values_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared cache of the display format. It is filled on the first read of contactformat and kept
    ''' for all Contact instances.
    ''' </summary>
    Private Shared _contactformat As String = String.Empty


    ''' <summary>
    ''' Reads the format lazily. The test is IsNullOrEmpty, so an empty result is not cached and the
    ''' query runs again on the next read.
    ''' </summary>
    Public Shared ReadOnly Property contactformat() As String
        Get
            Try
                If (String.IsNullOrEmpty(_contactformat)) Then

                    ' The query joins preferences to preferences_locale on preferences_locale_id
                    ' and selects the format column. Its scalar result becomes the cached format.
                    Dim s_sql As String = "SELECT  contact_name_display_format " & vbTab & "FROM preferences,  preferences_locale " & vbTab & "where  preferences_locale.preferences_locale_id = preferences.preferences_locale_id "

                    _contactformat = clsArchiOfficeHelper.gf_ExecuteScalar(s_sql)

                    If Not String.IsNullOrEmpty(_contactformat) Then
                        ' Angle-bracket tokens such as <firstname> are stored as {firstname}, the
                        ' form that the display-name getter replaces.
                        _contactformat = _contactformat.Replace("<", "{").Replace(">", "}")
                    End If
                End If
                ' If an exception occurs, it is reported and the property returns Nothing, which is the
                ' default for a String property with no Return.
                Return _contactformat

            Catch ex As Exception
                ' The error is reported with the property name as the source, and the cache is
                ' left as it was.
                OnAOOutlookErrorEvnt("contactformat", New AOOutlookErrArgs(ex.ToString()))
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Writes the contact and then every address. Example: with two addresses where the first
    ''' throws, progress goes 0, 1 and 2 of 2, the second address is still saved, and the error text
    ''' names Address No:1.
    ''' </summary>
    Public Function save() As Int16
        Dim i_add_no As Integer = 1

        If Me.MyState = BoState.BoNew Then
            ' Reading clc_contact_name_display here builds the display name from the format, so
            ' the first save may trigger the format query.
            clsArchiOfficeHelper.gf_CreaterContact(contact_id, contact_type, name_suffix, salutation, first_name, middle_initial, last_name, clc_contact_name_display, company_name, job_title, _
                                                                ol_client_id.ToString(), misc_comments, clc_primary_communication, create_date, modify_date)
        ElseIf Me.MyState = BoState.Dirty Then
            ' The update passes contact_id as text and an empty final argument. It leaves out
            ' ol_client_id, clc_primary_communication and create_date, so those are not changed by
            ' this path.
            clsArchiOfficeHelper.gf_UpdateContactByID(contact_type, name_suffix, salutation, first_name, middle_initial, last_name, clc_contact_name_display, company_name, job_title, _
                                                                contact_id.ToString(), misc_comments, modify_date, "")
        End If
        ' Progress is reported before the loop, so a contact with no addresses still appears in
        ' the progress output; the value is the number of addresses done.
        AOOutlookSyncInPrograss(Me.name_suffix & first_name & last_name & " Address :", Addresses.Count, 0)
        ' Starts as Nothing, which concatenation treats as empty, so the first failure starts the
        ' text.
        Dim s_exception As String = Nothing
        For Each single_add As Address In Me.Addresses
            Try
                ' Communication failures inside an address are reported by Address.save itself and
                ' do not reach this catch. Only a failure of the address create or update does,
                ' and in that case that address's communications were not saved.
                single_add.save()
            Catch ex As Exception
                ' Each entry begins with a new line, so the whole text starts with one. The number
                ' is the 1-based position of the address in the list.
                s_exception = s_exception & Environment.NewLine & " Contact Name:" & first_name & Environment.NewLine & " Address No:" & i_add_no.ToString() & Environment.NewLine & " Excption Dtl: " & ex.ToString()
            End Try
            i_add_no = i_add_no + 1
            AOOutlookSyncInPrograss(Me.name_suffix & first_name & last_name & " Address :", Addresses.Count, i_add_no - 1)
        Next

        If Not String.IsNullOrEmpty(s_exception) Then
            ' One event carries all address failures; the return value below stays 1 either way.
            OnAOOutlookErrorEvnt("Contact.Save", New AOOutlookErrArgs(s_exception))
        End If
        Return 1

    End Function
End Class
