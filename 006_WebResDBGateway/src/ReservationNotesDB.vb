' Reads and writes the one notes row per reservation in ResNotesTbl through DataAccess, keyed on
' ResNum. GetItem and NoteRecordExists run the same lookup. SaveItem updates an existing row and
' AddItem creates a new one. Neither checks which case applies, so NoteRecordExists is how a
' caller chooses between them.
Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

''' <summary>
''' Gateway for ResNotesTbl: one row of note text per reservation, keyed on ResNum.
''' </summary>
Public Class ReservationNotesDB
    Inherits BaseDB

    ''' <summary>
    ''' A reservation with no notes row gets an empty note carrying its number, never Nothing.
    ''' </summary>
    Public Shared Function GetItem(ByVal reservationNumber As Integer) As ReservationNote
        Dim retItem As New ReservationNote()
        retItem.ReservationNumber = reservationNumber
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("ResNotesTbl", "ResNum", reservationNumber)
            ' If several rows share the ResNum, the loop leaves the last row's text in Note. With
            ' no row, Note keeps its default.
            While dbReader.Read
                retItem.Note = GetDbString(dbReader, "Notes")
            End While
        End Using
        Return retItem
    End Function

    Public Shared Function NoteRecordExists(ByVal reservationNumber As Integer) As Boolean
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("ResNotesTbl", "ResNum", reservationNumber)
            ' True when the lookup returns at least one row. Using still disposes the reader after
            ' the value is taken for Return.
            Return dbReader.Read
        End Using
    End Function

    Public Shared Function SaveItem(ByVal reservationNote As ReservationNote) As Boolean
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("ResNotesTbl", DataAccess.ExecuteType.Update, reservationNote.DBParams, "ResNum", False)
            dataAccess.CommitTransaction()
            Return True
        Catch ex As Exception
            ' Any failure rolls back and rethrows, so SaveItem returns True or throws and never
            ' returns False.
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Function

    Public Shared Function AddItem(ByVal reservationNote As ReservationNote) As Boolean
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("ResNotesTbl", DataAccess.ExecuteType.Create, reservationNote.DBParams, "ResNum", False)
            dataAccess.CommitTransaction()
            Return True
        Catch ex As Exception
            ' As in SaveItem, a failed insert is rolled back and rethrown, so AddItem never
            ' returns False.
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Function

End Class
