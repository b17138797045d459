''' <summary>
''' Describes a chargeable or discount line item by its categories, code, description, tax flags,
''' percent and amount, and turns it into a DBParamList for database calls. ChargeDiscountItemList
''' can sort itself alphabetically by Description by passing a ChargeDiscountItemComparer to
''' List.Sort.
''' </summary>
Public Class ChargeDiscountItem

  Public Property CWCategory As String
  Public Property GlCategory As String
  Public Property ItemCode As String
  Public Property Description As String
  Public Property Taxable As Boolean
  Public Property ApplyDaily As Boolean
  Public Property ApplyDisc As Boolean
  Public Property IncludeXPerson As Boolean
  Public Property DiscPercent As Single
  Public Property Amount As Single
  Public Property Tax1 As Boolean
  Public Property Tax2 As Boolean
  Public Property Tax3 As Boolean
  Public Property Type As String
  Public Property PayType As String
  Public Property Apply As String

  ''' <summary>
  ''' Builds a fresh list on every read, with 16 pairs in declaration order; the String properties
  ''' have no default, so unset ones are passed as Nothing.
  ''' </summary>
  Public ReadOnly Property DBParams As DBParamList
    Get
      Dim p As New DBParamList
      p.Add(New ColumnNameValuePair("CWCategory", CWCategory))
      ' The column is spelled "GLCategory" while the property is GlCategory.
      p.Add(New ColumnNameValuePair("GLCategory", GlCategory))
      p.Add(New ColumnNameValuePair("ItemCode", ItemCode))
      p.Add(New ColumnNameValuePair("Description", Description))
      p.Add(New ColumnNameValuePair("Taxable", Taxable))
      p.Add(New ColumnNameValuePair("ApplyDaily", ApplyDaily))
      p.Add(New ColumnNameValuePair("ApplyDisc", ApplyDisc))
      p.Add(New ColumnNameValuePair("IncludeXPerson", IncludeXPerson))
      p.Add(New ColumnNameValuePair("DiscPercent", DiscPercent))
      p.Add(New ColumnNameValuePair("Amount", Amount))
      p.Add(New ColumnNameValuePair("Tax1", Tax1))
      p.Add(New ColumnNameValuePair("Tax2", Tax2))
      p.Add(New ColumnNameValuePair("Tax3", Tax3))
      p.Add(New ColumnNameValuePair("Type", Type))
      p.Add(New ColumnNameValuePair("PayType", PayType))
      p.Add(New ColumnNameValuePair("Apply", Apply))
      Return p
    End Get
  End Property

End Class

Public Class ChargeDiscountItemList
  Inherits List(Of ChargeDiscountItem)

  Public Sub New()
  End Sub

  ''' <summary>
  ''' List.Sort is not stable, so items with equal descriptions may end up in any relative order.
  ''' </summary>
  Public Sub SortByDescription()
    Dim comp As New ChargeDiscountItemComparer
    Sort(comp)
  End Sub

End Class

Public Class ChargeDiscountItemComparer
  Implements IComparer(Of ChargeDiscountItem)

  Public Function Compare(x As ChargeDiscountItem, y As ChargeDiscountItem) As Integer Implements IComparer(Of ChargeDiscountItem).Compare
    ' String.Compare here is culture-sensitive, and a Nothing description sorts before every
    ' string, including "".
    Return (String.Compare(x.Description, y.Description))
  End Function

End Class
