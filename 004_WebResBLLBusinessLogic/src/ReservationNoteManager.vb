' Reads a reservation's note and saves it as an upsert. Save asks the notes gateway whether a
' record exists for the note's reservation number, then updates that record or adds a new one,
' returning the gateway's Boolean.
Imports WebRes.Util
Imports WebRes.BO.BusinessObjects

Public Class ReservationNoteManager
    Public Shared Function GetNote(ByVal ReservationNumber As Integer) As ReservationNote
        Return DB.Gateway.ReservationNotesDB.GetItem(ReservationNumber)
    End Function

    Public Shared Function Save(ByVal ReservationNote As ReservationNote) As Boolean

        If DB.Gateway.ReservationNotesDB.NoteRecordExists(ReservationNote.ReservationNumber) = True Then
            Return DB.Gateway.ReservationNotesDB.SaveItem(ReservationNote)
        Else
            Return DB.Gateway.ReservationNotesDB.AddItem(ReservationNote)
        End If
    End Function

End Class
