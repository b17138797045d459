' These tests exercise DataAccess's statement building on a fresh database per test. They cover
' how auto-number and key columns are used in INSERT, UPDATE and DELETE, how updates without a key
' are refused, how raw SQL is rewritten, transaction rollback, and the bracketing of the Section
' column. Params turns alternating name and value arguments into the column list that
' ExecuteNonQuery takes.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports Xunit

Public Class DataAccessTests

    Public Sub New()
        TestDatabase.Create()
    End Sub

    ''' <summary>
    ''' The pairs must have even length, or pairs(i + 1) runs past the end of the array.
    ''' </summary>
    Private Shared Function Params(ParamArray pairs() As Object) As DBParamList
        Dim list As New DBParamList
        For i As Integer = 0 To pairs.Length - 1 Step 2
            list.Add(New ColumnNameValuePair(CStr(pairs(i)), pairs(i + 1)))
        Next
        Return list
    End Function

    <Fact>
    Public Sub AutoNumberIdIsLeftOutOfInsertAndSet()
        Dim db As New DataAccess
        ' New rows carry no RowID (as the business objects leave out an unset ID); the engine numbers them.
        db.ExecuteNonQuery("EmployeeTbl", DataAccess.ExecuteType.Create, Params("Employee Name", "Ann"), "RowID", True)
        db.ExecuteNonQuery("EmployeeTbl", DataAccess.ExecuteType.Create, Params("Employee Name", "Bob"), "RowID", True)
        ' The True flag marks RowID as auto-numbered, so it is left out of the SET and used only
        ' in the WHERE. One row is affected, and Bob becomes Bea.
        Assert.Equal(1, db.ExecuteNonQuery("EmployeeTbl", DataAccess.ExecuteType.Update, Params("RowID", 2, "Employee Name", "Bea"), "RowID", True))

        Dim table As DataTable = db.GetTable("SELECT * FROM EmployeeTbl ORDER BY RowID")
        Assert.Equal({1, 2}, table.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("RowID"))).ToArray())
        Assert.Equal({"Ann", "Bea"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Employee Name"))).ToArray())
    End Sub

    <Fact>
    Public Sub MultiColumnIdUpdatesAndDeletesOnlyTheMatchingRow()
        Dim db As New DataAccess
        ' The ID column here is not auto-numbered, so PaymentNumber is written; two rows share
        ' payment number 1.
        db.ExecuteNonQuery("CreditsTbl", DataAccess.ExecuteType.Create, Params("PaymentNumber", 1, "ResNum", 10, "Status", "Applied"), "PaymentNumber", False)
        db.ExecuteNonQuery("CreditsTbl", DataAccess.ExecuteType.Create, Params("PaymentNumber", 1, "ResNum", 11, "Status", "Applied"), "PaymentNumber", False)
        Dim keys() As String = {"PaymentNumber", "ResNum"}

        ' With both key columns in the WHERE, only the ResNum 11 row becomes Void.
        Assert.Equal(1, db.ExecuteNonQuery("CreditsTbl", DataAccess.ExecuteType.Update, Params("PaymentNumber", 1, "ResNum", 11, "Status", "Void"), keys))
        Assert.Equal("Applied", db.GetTable("CreditsTbl", "ResNum", 10).Rows(0)("Status"))
        Assert.Equal("Void", db.GetTable("CreditsTbl", "ResNum", 11).Rows(0)("Status"))

        Assert.Equal(1, db.ExecuteNonQuery("CreditsTbl", DataAccess.ExecuteType.Delete, Params("PaymentNumber", 1, "ResNum", 10), keys))
        Assert.Equal(1, db.GetTable("SELECT * FROM CreditsTbl").Rows.Count)
    End Sub

    <Fact>
    Public Sub UpdateWithoutIdIsRefused()
        Dim db As New DataAccess
        ' Both an empty key name and an empty key array throw ArgumentNullException rather than
        ' updating every row.
        Assert.Throws(Of ArgumentNullException)(Function() db.ExecuteNonQuery("CreditsTbl", DataAccess.ExecuteType.Update, Params("Status", "Void"), ""))
        Assert.Throws(Of ArgumentNullException)(Function() db.ExecuteNonQuery("CreditsTbl", DataAccess.ExecuteType.Update, Params("Status", "Void"), New String() {}))
    End Sub

    <Fact>
    Public Sub DeleteIsRewrittenToDeleteFrom()
        Dim db As New DataAccess
        For Each id As String In {"a", "b", "c"}
            db.ExecuteNonQuery("AppSystem", DataAccess.ExecuteType.Create, Params("ID", id), "ID")
        Next
        ' "Delete AppSystem ..." only runs because it is rewritten to "Delete From AppSystem ...".
        Assert.Equal(1, db.ExecuteNonQuery("AppSystem", DataAccess.ExecuteType.Delete, Params("ID", "b"), "ID", False))
        ' Raw SQL passed to the one-argument overload goes through the same rewrite.
        Assert.Equal(1, db.ExecuteNonQuery("Delete AppSystem WHERE ID = 'a'"))
        ' Of the three rows, only "c" survives the two deletes.
        Assert.Equal("c", db.GetTable("SELECT * FROM AppSystem").Rows.Cast(Of DataRow).Single()("ID"))
    End Sub

    <Fact>
    Public Sub RolledBackInsertIsGone()
        Dim db As New DataAccess
        db.BeginTransaction()
        db.ExecuteNonQuery("AppSystem", DataAccess.ExecuteType.Create, Params("ID", "x", "Section", "Main"), "ID")
        db.RollbackTransaction()
        ' The insert ran inside the transaction, so after the rollback the lookup finds no row.
        Assert.Equal(0, db.GetTable("AppSystem", "ID", "x").Rows.Count)
    End Sub

    <Fact>
    Public Sub SectionIsBracketedEvenInsideStringLiterals()
        Dim db As New DataAccess
        ' The stored text already contains the brackets, "t.[Section]".
        db.ExecuteNonQuery("AppSystem", DataAccess.ExecuteType.Create, Params("ID", "s", "Section", "Main", "Data", "t.[Section]"), "ID")
        ' Every Section in the query becomes [Section], even inside the literal, so 't.Section'
        ' becomes 't.[Section]' and matches the stored value.
        Dim table As DataTable = db.GetTable("SELECT a.Section, Data FROM AppSystem a WHERE Data = 't.Section'")
        Assert.Equal("Main", table.Rows(0)("Section"))
    End Sub

End Class
