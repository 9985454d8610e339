Imports Microsoft.Office.Interop

''' <summary>
''' Finds items in the application's Outlook folders by their user properties, and lists the mail
''' folders that the e-mail sync reads.
''' </summary>
Public Class clsOutlookHelper
    Inherits clsAOGeneral

    ''' <summary>
    ''' The item in the folder of that type whose OUTLOOKID user property is the given id, or Nothing.
    ''' </summary>
    Public Shared Function gf_GetOutlookItemByUserPropertyID(ByVal itemtype As Outlook.OlItemType, ByVal outlookid As String) As Object
        Dim lo_folder As Outlook.MAPIFolder = gf_GetArchiFolder(itemtype)
        If lo_folder Is Nothing Then Return Nothing
        Return (From itm In lo_folder.Items Where itm.UserProperties("OUTLOOKID") IsNot Nothing AndAlso itm.UserProperties("OUTLOOKID").Value.ToString() = outlookid).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Every appointment in the calendar folder whose user property of that name holds the value.
    ''' </summary>
    Public Shared Function gf_GetAptListByMasterID(ByVal propertyname As String, ByVal value As String) As List(Of Outlook.AppointmentItem)
        Dim lo_folder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        If lo_folder Is Nothing Then Return New List(Of Outlook.AppointmentItem)
        Return (From itm In lo_folder.Items Where itm.UserProperties(propertyname) IsNot Nothing AndAlso itm.UserProperties(propertyname).Value.ToString() = value Select CType(itm, Outlook.AppointmentItem)).ToList()
    End Function

    ''' <summary>
    ''' The recurring appointments of one recurrence, found by the MASTEROUTLOOKID property that
    ''' lf_SaveAppointment tags them with.
    ''' </summary>
    Public Shared Function gf_GetIndividualRecurringAppointmentList(ByVal rec_id As String) As List(Of Outlook.AppointmentItem)
        Return gf_GetAptListByMasterID("MASTEROUTLOOKID", rec_id).Where(Function(apt) apt.IsRecurring).ToList()
    End Function

    ''' <summary>
    ''' One entry per mail folder under "Project eMails", "Contact eMails" and "Company eMails", with
    ''' the mails changed since the given date.
    ''' </summary>
    Public Shared Function gf_GetEmailSyncHelperCollection(ByVal lastsyncdate As Date) As List(Of clsEmailSyncHelper)
        Dim ll_helpers As New List(Of clsEmailSyncHelper)
        Dim lo_mailfolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
        Dim ls_filter As String = "[LastModificationTime] >= '" & lastsyncdate.ToString("g") & "'"
        For Each ls_base As String In {"Project eMails", "Contact eMails", "Company eMails"}
            Dim lo_base As Outlook.MAPIFolder = lo_mailfolder.Folders(ls_base)
            If lo_base Is Nothing Then Continue For
            For Each lo_folder As Outlook.MAPIFolder In lo_base.Folders
                ll_helpers.Add(New clsEmailSyncHelper With {.BaseFolder = ls_base, .EmailParentFolder = lo_folder.Name, .EmailCollection = lo_folder.Items.Restrict(ls_filter)})
            Next
        Next
        Return ll_helpers
    End Function
End Class
