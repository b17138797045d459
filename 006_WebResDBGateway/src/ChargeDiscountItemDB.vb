' Reads and creates rows of ChargeDiscItemsTbl, turning each row into a ChargeDiscountItem through
' one shared mapping method. Every query builds a SELECT string, streams it through a DataAccess
' reader and hands each row to FillChargeDiscountItemObject. List queries collect every row, while
' single-item queries keep whichever row is read last. All methods use one shared DataAccess
' instance, so AddItem's transaction is begun, committed or rolled back on the same object the
' readers use. Text arguments have their single quotes doubled before being embedded in a SQL
' literal.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util.Globals
Imports WebRes.DB.Database

#Region " ChargeDiscountItemDB "

Public Class ChargeDiscountItemDB
    Inherits BaseDB
    ''' <summary>
    ''' Shared by every call in this class; it is initialized once with the class and never
    ''' replaced.
    ''' </summary>
    Private Shared ReadOnly _db As New DataAccess

    ''' <summary>
    '''  Get discount items
    ''' </summary>
    Public Shared Function GetDiscountItems() As ChargeDiscountItemList
        ' Collects rows whose CWCategory is exactly 'Discount'; if none match, an empty list is
        ' returned rather than Nothing.
        Dim chargeDiscountItemList As New ChargeDiscountItemList
        Dim sSQL As String
        sSQL = "SELECT * FROM ChargeDiscItemsTbl Where CWCategory = 'Discount'"
        Using chargeDiscountItemReader As DbDataReader = _db.GetReader(sSQL)
            While chargeDiscountItemReader.Read
                chargeDiscountItemList.Add(FillChargeDiscountItemObject(chargeDiscountItemReader))
            End While
        End Using
        Return chargeDiscountItemList
    End Function
    ''' <summary>
    '''  Get Charge items
    ''' </summary>
    Public Shared Function GetChargeItems() As ChargeDiscountItemList
        Dim chargeDiscountItemList As New ChargeDiscountItemList
        Dim sSQL As String
        ' Uses the same loop as GetDiscountItems but filters on 'ChargeItem'; both depend on
        ' FillChargeDiscountItemObject for the column mapping.
        sSQL = "SELECT * FROM ChargeDiscItemsTbl Where CWCategory = 'ChargeItem'"
        Using chargeDiscountItemReader As DbDataReader = _db.GetReader(sSQL)
            While chargeDiscountItemReader.Read
                chargeDiscountItemList.Add(FillChargeDiscountItemObject(chargeDiscountItemReader))
            End While
        End Using
        Return chargeDiscountItemList
    End Function

    Public Shared Function AddItem(ByVal chargeDiscountItem As ChargeDiscountItem) As Boolean
        Try
            ' CWCategory and Description are passed to ExecuteNonQuery as the ignoreFields array,
            ' alongside the item's DBParams for the Create.
            Dim ignoreFields() As String = {"CWCategory", "Description"}
            Dim db As New DatabaseDB
            ' The create runs inside a transaction. On any exception it is rolled back and the
            ' exception is rethrown, so the method either returns True or throws and never returns
            ' False.
            _db.BeginTransaction()
            _db.ExecuteNonQuery("ChargeDiscItemsTbl", DataAccess.ExecuteType.Create, chargeDiscountItem.DBParams, ignoreFields)
            _db.CommitTransaction()
            Return True
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Function

    Public Shared Function GetItemByApply(ByVal applyCode As String) As ChargeDiscountItem
        Dim chargeDiscountItem As ChargeDiscountItem = Nothing
        Dim sSQL As String
        ' Doubling single quotes keeps a code such as AB'C inside the literal as 'AB''C'. If
        ' several rows share the code, the loop keeps the last one read; if none match, Nothing is
        ' returned.
        sSQL = "SELECT * FROM ChargeDiscItemsTbl Where Apply = '" & Replace(applyCode, "'", "''") & "'"
        Using DBReader As DbDataReader = _db.GetReader(sSQL)
            While DBReader.Read
                chargeDiscountItem = FillChargeDiscountItemObject(DBReader)
            End While
        End Using
        Return chargeDiscountItem
    End Function

    Public Shared Function GetItemByApplyTo(ByVal ApplyTo As String) As ChargeDiscountItem
        Dim chargeDiscountItem As ChargeDiscountItem = Nothing
        Dim sSQL As String
        ' Queries the Apply column exactly as GetItemByApply does, so both methods return the same
        ' item for the same argument.
        sSQL = "SELECT * FROM ChargeDiscItemsTbl WHERE Apply = '" & Replace(ApplyTo, "'", "''") & "'"

        Using DBReader As DbDataReader = _db.GetReader(sSQL)
            While DBReader.Read
                chargeDiscountItem = FillChargeDiscountItemObject(DBReader)
            End While
        End Using
        Return chargeDiscountItem
    End Function

    Public Shared Function GetItem(ByVal itemCode As String, ByVal CWCategory As ENUMS.CWCategory) As ChargeDiscountItem
        Dim chargeDiscountItem As ChargeDiscountItem = Nothing
        Dim sCWCategory As String
        ' Tools.CWCategoryToName converts the enum to its stored text, which is then compared
        ' against CWCategory, so an item code is matched only within the requested category.
        sCWCategory = Tools.CWCategoryToName(CWCategory)
        Dim sSQL As String
        sSQL = "SELECT * FROM ChargeDiscItemsTbl WHERE ItemCode = '" & Replace(itemCode, "'", "''") & "' AND CWCategory = '" & sCWCategory & "'"

        Using chargeDiscountItemReader As DbDataReader = _db.GetReader(sSQL)
            While chargeDiscountItemReader.Read
                chargeDiscountItem = FillChargeDiscountItemObject(chargeDiscountItemReader)
            End While
        End Using
        Return chargeDiscountItem
    End Function

    ''' <summary>
    ''' Maps one row to a ChargeDiscountItem by column name using the GetDb helpers; renaming a
    ''' column or changing its type in the table must be mirrored here.
    ''' </summary>
    Private Shared Function FillChargeDiscountItemObject(ByVal DataRecord As IDataRecord) As ChargeDiscountItem

        Dim chargeDiscountItem As New ChargeDiscountItem With {.CWCategory = GetDbString(DataRecord, "CWCategory"), _
                                                               .GlCategory = GetDbString(DataRecord, "glCategory"), _
                                                               .ItemCode = GetDbString(DataRecord, "itemCode"), _
                                                               .Description = GetDbString(DataRecord, "description"), _
                                                               .Taxable = GetDbBoolean(DataRecord, "taxable"), _
                                                               .ApplyDaily = GetDbBoolean(DataRecord, "applyDaily"), _
                                                               .ApplyDisc = GetDbBoolean(DataRecord, "applyDisc"), _
                                                               .IncludeXPerson = GetDbBoolean(DataRecord, "includeXPerson"), _
                                                               .DiscPercent = GetDbSingle(DataRecord, "discPercent"), _
                                                               .Amount = GetDbSingle(DataRecord, "amount"), _
                                                               .Tax1 = GetDbBoolean(DataRecord, "tax1"), _
                                                               .Tax2 = GetDbBoolean(DataRecord, "tax2"), _
                                                               .Tax3 = GetDbBoolean(DataRecord, "tax3"), _
                                                               .Type = GetDbString(DataRecord, "type"), _
                                                               .PayType = GetDbString(DataRecord, "payType"), _
                                                               .Apply = GetDbString(DataRecord, "Apply")}
        Return chargeDiscountItem
    End Function

End Class
#End Region
