' Models pricing rules whose actions are short text commands made of a rate name, an operator, an
' amount and a trailing $ or %. RuleActionList splits comma-separated text into RuleAction
' objects, and each RuleAction reparses its text on every property read. ModOperator depends on
' RateType, and Amount depends on ModOperator.
Imports WebRes.Util

Public Class Rule

    Public Property ID As String
    Public Property Name As String
    Public Property RuleType As String
    Public Property Enabled As Boolean
    Public Property RatePeriod As RatePeriod
    Public Property RuleConditions As String
    Property RuleActions As RuleActionList

End Class

Public Class RuleList
    Inherits List(Of Rule)
End Class

Public Class RuleAction
    Public Sub New()

    End Sub
    Public Sub New(ruleText As String)
        Me.RuleText = ruleText
    End Sub

    Private _RuleText As String
    Public Property RuleText As String
        Get
            ' Null becomes "", so the StartsWith, EndsWith and Split calls below never receive
            ' Nothing.
            If String.IsNullOrEmpty(_RuleText) Then
                Return ""
            Else
                Return _RuleText
            End If
        End Get
        Set(ByVal value As String)
            _RuleText = value
        End Set
    End Property

    Public ReadOnly Property RateType As String
        Get
            Dim lRet As String = ""
            ' Prefixes are tested in this order and the first match wins. Text with no known
            ' prefix yields "".
            If RuleText.StartsWith("DailyRate") Then
                Return "DailyRate"
            ElseIf RuleText.StartsWith("WeeklyRate") Then
                Return "WeeklyRate"
            ElseIf RuleText.StartsWith("MonthlyRate") Then
                Return "MonthlyRate"
            ElseIf RuleText.StartsWith("ExtraAdult") Then
                Return "ExtraAdult"
            ElseIf RuleText.StartsWith("ExtraChild") Then
                Return "ExtraChild"
            ElseIf RuleText.StartsWith("Pets") Then
                Return "Pets"
            ElseIf RuleText.StartsWith("Weekend") Then
                Return "Weekend"
            ElseIf RuleText.StartsWith("50Amp") Then
                Return "50Amp"
            ElseIf RuleText.StartsWith("Hol/Event1") Then
                Return "Hol/Event1"
            ElseIf RuleText.StartsWith("Hol/Event2") Then
                Return "Hol/Event2"
            Else
                Return lRet
            End If
        End Get
    End Property
    Public ReadOnly Property ModOperator As String
        Get
            Dim lRet As String = RuleText
            ' Example "DailyRate+5$": the suffix is dropped, giving "DailyRate+5", and the
            ' character at index 9, just after the prefix, gives "+".
            If lRet.EndsWith("$") Or
               lRet.EndsWith("%") Then
                lRet = lRet.Substring(0, lRet.Length - 1)
                Return lRet.Substring(RateType.Length, 1)
            Else
                ' Without a suffix, every character that occurs in the prefix acts as a split
                ' separator. The first character of the last remaining piece is taken as the
                ' operator.
                Dim parts As String() = lRet.Split(RateType.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                Return parts(parts.GetUpperBound(0)).Substring(0, 1)
            End If
        End Get
    End Property
    Public ReadOnly Property Amount As Single
        Get
            Dim parts As String() = RuleText.Split(ModOperator.ToCharArray)
            ' Example "DailyRate+5$" splits on "+" into "DailyRate" and "5$". The last character
            ' is cut, and "5" converts to 5. Text that holds the operator other than once gives 0.
            If parts.GetUpperBound(0) = 1 AndAlso Not String.IsNullOrEmpty(parts(1)) Then
                Return parts(1).Substring(0, parts(1).Length - 1)
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property IsPercentage As Boolean
        Get
            If RuleText.EndsWith("%") Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
End Class


Public Class RuleActionList
    Inherits List(Of RuleAction)
    Public Sub New()

    End Sub
    Public Sub New(ActionText As String)
        ' Each comma-separated piece is trimmed and becomes one RuleAction, kept in the same
        ' order.
        Dim parts As String() = ActionText.Split(New Char() {","c})

        For Each part As String In parts
            Me.Add(New RuleAction(part.Trim))
        Next part
    End Sub

End Class
