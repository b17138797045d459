' Loads rows from the rules table and turns each one into a Rule object. Four shared query methods
' build SQL text, read rows through one shared DataAccess reader, and pass each row to
' FillRatePeriodObject for mapping. Mapping a row also calls RatePeriodDB for its rate period, so
' a list query makes one extra lookup per row. Each reader is closed in a Finally block, whether
' reading succeeds or throws.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

Public Class RateRulesDB
    Inherits BaseDB

    ''' <summary>
    ''' Shared by every method of the class, so all queries go through the same DataAccess instance.
    ''' </summary>
    Private Shared _db As New DataAccess

    Public Shared Function GetItemsActionContains(action As String) As RuleList
        Dim dr As IDataReader = Nothing
        Dim b As Rule = Nothing
        Dim list As New RuleList
        Try
            ' Single quotes are doubled so the value stays inside the SQL string literal, and the
            ' asterisks on both sides let the text match anywhere within the Action column.
            dr = _db.GetReader("SELECT * FROM RulesTbl WHERE [Action] Like '*" & Replace(action, "'", "''") & "*'")
            While dr.Read()
                b = FillRatePeriodObject(dr)
                list.Add(b)
            End While
        Finally
            ' dr stays Nothing if GetReader throws, so it is checked before closing.
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then dr.Close()
            End If
        End Try
        Return list
    End Function


    Public Shared Function GetItemsByType(ruleType As String) As RuleList
        Dim dr As IDataReader = Nothing
        Dim b As Rule = Nothing
        Dim list As New RuleList
        Try
            dr = _db.GetReader("SELECT * FROM RulesTbl WHERE RuleType = '" & Replace(ruleType, "'", "''") & "'")
            While dr.Read()
                b = FillRatePeriodObject(dr)
                list.Add(b)
            End While
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then dr.Close()
            End If
        End Try

        Return list
    End Function

    Public Shared Function GetItems() As RuleList
        Dim dr As IDataReader = Nothing
        Dim b As Rule = Nothing
        Dim list As New RuleList
        Try
            dr = _db.GetReader("SELECT * FROM RulesTbl")
            While dr.Read()
                b = FillRatePeriodObject(dr)
                list.Add(b)
            End While
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then dr.Close()
            End If
        End Try
        Return list
    End Function


    Public Shared Function GetItemByID(ID As String) As Rule
        Dim dr As IDataReader = Nothing
        Dim rl As Rule = Nothing
        Try
            dr = _db.GetReader("SELECT * FROM RulesTbl WHERE GUID = '" & Replace(ID, "'", "''") & "'")
            ' Only the last matching row is kept, and with no match the result stays Nothing.
            While dr.Read()
                rl = FillRatePeriodObject(dr)
            End While
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then dr.Close()
            End If
        End Try
        Return rl

    End Function

    Private Shared Function FillRatePeriodObject(DataRecord As IDataRecord) As Rule

        Dim rl As New Rule

        rl.ID = GetDbString(DataRecord, "GUID")
        rl.Name = GetDbString(DataRecord, "RuleName")
        rl.RuleType = GetDbString(DataRecord, "RuleType")
        ' Only the exact text "1" counts as enabled, so "0", "True" or an empty value give False.
        rl.Enabled = If(GetDbString(DataRecord, "Enabled") = "1", True, False)
        rl.RatePeriod = RatePeriodDB.GetItemByID(GetDbInt(DataRecord, "RPID"))
        rl.RuleConditions = GetDbString(DataRecord, "Condition")
        rl.RuleActions = New RuleActionList(GetDbString(DataRecord, "Action"))

        Return rl
    End Function


End Class
