''' <summary>
''' Checks how clsAOGeneral.gf_GetArchiFolder picks the Outlook folder for an item type under an
''' ArchiOffice folder in the store named by gs_OutlookBaseFolderName. The tests cover the contacts,
''' calendar and tasks subfolders it makes, reuse on a later call, the fall back to the Outlook Data
''' File store when the named store is absent, and the Nothing it returns when a type's
''' separate-folder option is off.
''' </summary>
Public Class ArchiFolderTests
    Inherits Fixture

    <Fact>
    Public Sub MakesTheTypeFoldersUnderTheApplicationFolderOfTheBaseFolder()
        Dim contacts As MAPIFolder = clsAOGeneral.gf_GetArchiFolder(OlItemType.olContactItem)
        Dim calendar As MAPIFolder = clsAOGeneral.gf_GetArchiFolder(OlItemType.olAppointmentItem)
        Dim tasks As MAPIFolder = clsAOGeneral.gf_GetArchiFolder(OlItemType.olTaskItem)

        Assert.Equal("\\Personal Folders\ArchiOffice\ArchiOffice Contacts", contacts.FolderPath)
        Assert.Equal("\\Personal Folders\ArchiOffice\ArchiOffice Calendar", calendar.FolderPath)
        Assert.Equal("\\Personal Folders\ArchiOffice\ArchiOffice Tasks", tasks.FolderPath)
        Assert.True(contacts.ShowAsOutlookAB)
        ' A second call finds the folder it made instead of making another.
        Assert.Same(contacts, clsAOGeneral.gf_GetArchiFolder(OlItemType.olContactItem))
        ' Three type calls plus the repeat leave exactly three subfolders, so the repeat made
        ' none.
        Assert.Equal(3, Session().Folders("Personal Folders").Folders("ArchiOffice").Folders.Count)
    End Sub

    <Fact>
    Public Sub FallsBackToOutlookDataFileWhenTheBaseFolderIsMissing()
        Session().Folders.Add("Outlook Data File")
        clsAOGeneral.gs_OutlookBaseFolderName = "No Such Store"

        ' Mail gets the ArchiOffice folder itself rather than a type subfolder.
        Dim mail As MAPIFolder = clsAOGeneral.gf_GetArchiFolder(OlItemType.olMailItem)

        Assert.Equal("\\Outlook Data File\ArchiOffice", mail.FolderPath)
        ' The store that was found is written back into gs_OutlookBaseFolderName.
        Assert.Equal("Outlook Data File", clsAOGeneral.gs_OutlookBaseFolderName)
    End Sub

    <Fact>
    Public Sub ReturnsNothingForTypesWhoseSeparateFolderOptionIsOff()
        clsAOGeneral.KeepArchiContactInSeperateFolder = False
        clsAOGeneral.KeepArchiAppointmentInSeperaterFolder = False
        clsAOGeneral.KeepArchiTasksInSeperaterFolder = False

        Assert.Null(clsAOGeneral.gf_GetArchiFolder(OlItemType.olContactItem))
        Assert.Null(clsAOGeneral.gf_GetArchiFolder(OlItemType.olAppointmentItem))
        Assert.Null(clsAOGeneral.gf_GetArchiFolder(OlItemType.olTaskItem))
        Assert.Equal(0, Session().Folders("Personal Folders").Folders("ArchiOffice").Folders.Count)
    End Sub
End Class
