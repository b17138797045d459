' Finds, merges, and saves guests through GuestDB. A guest is matched first by ID, then by email,
' then by phone, and finally by GuestDB.FindItem. UpdateGuestInfo fills blank fields on a stored
' guest and then runs Save. Save picks update or insert by looking the ID up in GuestHistoryTbl
' through DatabaseManager. The overloads without a flag call the flagged overloads with False.
Imports WebRes.DB.Gateway
Imports WebRes.BO.BusinessObjects

Public Class GuestManager

#Region " Retrieval - Guests can be retrieved by GuestID, email address, or phone number "

    Public Shared Function GetGuestByID(ByVal guestID As Integer) As Guest
        Return GetGuestByID(guestID, False)
    End Function

    Public Shared Function GetAllGuests() As GuestList
        Return GuestDB.GetItems()
    End Function

    ''' <summary>
    ''' Looks the guest up by GuestID, falling back to the incoming email. Blank fields on the
    ''' stored guest are filled, and the stored guest is always passed to Save. Example: stored
    ''' "Smith" with an empty City, incoming "Smith" with City "Austin", gives City "Austin". An
    ''' incoming "Jones" leaves every field unchanged.
    ''' </summary>
    Public Shared Function UpdateGuestInfo(Guest As Guest, GuestID As Integer) As Guest

        ' 1. retrieve guest by reservation guest id
        Dim existingGuest As Guest = GetGuestByID(GuestID)
        If existingGuest Is Nothing Then
            existingGuest = GetGuestByEmail(Guest.Email)
        End If

        ' 2. check last name: if different ignore update, if same update _
        '     anything that's blank in existing guest.
        If Not String.IsNullOrEmpty(existingGuest.LastName) Then
            ' Only a matching last name allows the merge. Fields that already hold a value are
            ' never overwritten.
            If existingGuest.LastName = Guest.LastName Then
                If String.IsNullOrEmpty(existingGuest.FirstName) Then
                    existingGuest.FirstName = Guest.FirstName
                End If

                If String.IsNullOrEmpty(existingGuest.Address) Then
                    existingGuest.Address = Guest.Address
                End If
                If String.IsNullOrEmpty(existingGuest.City) Then
                    existingGuest.City = Guest.City
                End If
                If String.IsNullOrEmpty(existingGuest.State) Then
                    existingGuest.State = Guest.State
                End If
                If String.IsNullOrEmpty(existingGuest.ZipCode) Then
                    existingGuest.ZipCode = Guest.ZipCode
                End If

                If String.IsNullOrEmpty(existingGuest.Country) Then
                    existingGuest.Country = Guest.Country
                End If
                If String.IsNullOrEmpty(existingGuest.Phone) Then
                    existingGuest.Phone = Guest.Phone
                End If
            End If
        Else
            ' The stored guest has no last name here, so the incoming last name is taken along
            ' with any other blank field.
            If String.IsNullOrEmpty(existingGuest.LastName) Then
                existingGuest.LastName = Guest.LastName
            End If
            If String.IsNullOrEmpty(existingGuest.FirstName) Then
                existingGuest.FirstName = Guest.FirstName
            End If
            If String.IsNullOrEmpty(existingGuest.Address) Then
                existingGuest.Address = Guest.Address
            End If
            If String.IsNullOrEmpty(existingGuest.City) Then
                existingGuest.City = Guest.City
            End If
            If String.IsNullOrEmpty(existingGuest.State) Then
                existingGuest.State = Guest.State
            End If
            If String.IsNullOrEmpty(existingGuest.ZipCode) Then
                existingGuest.ZipCode = Guest.ZipCode
            End If

            If String.IsNullOrEmpty(existingGuest.Country) Then
                existingGuest.Country = Guest.Country
            End If
            If String.IsNullOrEmpty(existingGuest.Phone) Then
                existingGuest.Phone = Guest.Phone
            End If
        End If


        Save(existingGuest)
        Return existingGuest
    End Function


    Public Shared Function GuestExists(guest As Guest) As Integer
        Dim existingGuest As Guest = Nothing
        ' 1. check by ID
        If guest.GuestID > 1 Then
            existingGuest = GetGuestByID(guest.GuestID)
        End If
        ' 2. if null & email contains @ : check by email
        If existingGuest Is Nothing Then
            If guest.Email.Contains("@") And guest.Email.Length > 4 Then
                existingGuest = GetGuestByEmail(guest.Email)
            End If
        End If
        ' 3. if null & phone not empty: check by phone 
        If existingGuest Is Nothing Then
            If Not String.IsNullOrEmpty(guest.Phone) Then
                existingGuest = GetGuestByPhone(guest.Phone)
            End If
        End If

        ' 4. otherwise let the gateway search for a matching guest
        If Not existingGuest Is Nothing Then
            Return existingGuest.GuestID
        Else
            Return GuestDB.FindItem(guest)
        End If
    End Function

    Public Shared Function GetGuestByID(ByVal guestID As Integer, ByVal includeHistory As Boolean) As Guest
        Return GuestDB.GetItemByID(guestID, includeHistory)
    End Function

    Public Shared Function GetGuestByEmail(ByVal emailAddress As String) As Guest
        Return GetGuestByEmail(emailAddress, False)
    End Function

    Public Shared Function GetGuestByEmail(ByVal emailAddress As String, ByVal complete As Boolean) As Guest
        Return GuestDB.GetItemByEmail(emailAddress, complete)
    End Function

    Public Shared Function GetGuestByPhone(ByVal phoneNumber As String) As Guest
        Return GetGuestByPhone(phoneNumber, False)
    End Function

    Public Shared Function GetGuestByPhone(ByVal phoneNumber As String, ByVal includeHistory As Boolean) As Guest
        Return GuestDB.GetItemByPhone(phoneNumber, includeHistory)
    End Function

#End Region

#Region " Add, Save, Delete "

    ''' <summary>
    ''' A guest with GuestID -1 whose email matches a stored guest takes that guest's ID. An ID
    ''' found in GuestHistoryTbl is updated; anything else is inserted. Example: a new guest whose
    ''' email matches guest 42 gets ID 42, and the lookup returns 42, so SaveItem runs.
    ''' </summary>
    Public Shared Function Save(guest As Guest) As Integer
        Dim updateGuestID As Integer = -1
        Dim existingGuest As Guest = Nothing
        ' 1. check by ID
        If guest.GuestID = -1 Then

            ' 2. if null & email contains @ : check by email
            If guest.Email.Contains("@") And guest.Email.Length > 4 Then
                existingGuest = GetGuestByEmail(guest.Email)
            End If
        End If

        If Not existingGuest Is Nothing Then
            guest.GuestID = existingGuest.GuestID
        End If

        ' 3. save
        If Not guest.GuestID = -1 Then
            ' GetNumberIDIsNumber returns the GuestID column from the matching row. The update
            ' path is taken only when that equals the guest's own ID.
            updateGuestID = DatabaseManager.GetNumberIDIsNumber("GuestHistoryTbl", "GuestID", guest.GuestID, "GuestID")
        End If

        If updateGuestID <> -1 AndAlso updateGuestID = guest.GuestID Then
            GuestDB.SaveItem(guest)
        Else
            GuestDB.AddItem(guest)
        End If
        Return guest.GuestID
    End Function

    ''' <summary>
    ''' Inserts through the migration path only when no guest has this ID. Existing guests are left
    ''' untouched, and the incoming ID is returned in both cases.
    ''' </summary>
    Public Shared Function SaveForMigration(guest As Guest) As Integer
        Dim check As Guest = GetGuestByID(guest.GuestID)
        If check Is Nothing Then
            GuestDB.AddItemForMigration(guest)
        End If

        Return guest.GuestID
    End Function

    ''' <summary>
    ''' Returns True whenever the gateway call does not throw.
    ''' </summary>
    Public Shared Function Delete(ByVal guest As Guest) As Boolean
        GuestDB.DeleteItem(guest)

        Return True
    End Function

    ''' <summary>
    ''' Last name is checked before first name, and the first missing one throws
    ''' ValidationException.
    ''' </summary>
    Public Shared Function ValidateGuest(ByVal guest As Guest) As Boolean
        If String.IsNullOrEmpty(guest.LastName) Then
            Throw New ValidationException(Vocab.Validation.Guest.LastNameRequired)
        End If

        If String.IsNullOrEmpty(guest.FirstName) Then
            Throw New ValidationException(Vocab.Validation.Guest.FirstNameRequired)
        End If

        Return True
    End Function

#End Region

End Class
