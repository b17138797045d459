' Holds fixed message texts for validation errors and dialogs, grouped into Vocab.Validation and
' Vocab.Dialogs. Each subject has its own class, with one shared read-only property per message.
' Managers pass these strings to ValidationException, as in
' ReservationManager.ValidateReservation, SiteManager.ValidateSite and
' SystemSetupManager.ValidateHowFoundOut. Inside Vocab.Validation, the class names Guest,
' Reservation and Site take precedence over the imported business objects of the same names.
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util
Imports WebRes.DB.Gateway

Namespace Vocab
Namespace Validation

    ''' <summary>
    ''' Message for a camping unit saved without a unit type.
    ''' </summary>
    Public Class CampingUnit
        Public Shared ReadOnly Property UnitTypeRequired As String
            Get
                Return "Camping Unit Type is a required field"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' These properties have no As clause, so they return Object holding the message string.
    ''' </summary>
    Public Class Guest
        Public Shared ReadOnly Property LastNameRequired
            Get
                Return "Last name is a required field."
            End Get
        End Property

        Public Shared ReadOnly Property FirstNameRequired
            Get
                Return "First name is a required field."
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Declared without types like those in Guest, so each property returns Object.
    ''' </summary>
    Public Class Employee
        Public Shared ReadOnly Property NameRequired
            Get
                Return "Employee name is a required field"
            End Get
        End Property

        Public Shared ReadOnly Property AccessCodeRequired
            Get
                Return "Access code is a required field"
            End Get
        End Property

        Public Shared ReadOnly Property AccessLevelRequired
            Get
                Return "Access level is a required field"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Message for a payment amount that is not above zero.
    ''' </summary>
    Public Class Payment
        Public Shared ReadOnly Property PaymentAmountRequired As String
            Get
                Return "Payment amount must be greater than $0"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Messages for a credit card record missing its guest ID or name.
    ''' </summary>
    Public Class CreditCard
        Public Shared ReadOnly Property GuestIDRequired As String
            Get
                Return "GuestID is required."
            End Get
        End Property

        Public Shared ReadOnly Property NameRequired As String
            Get
                Return "Name is required"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' ItemNotUnique contains a {0} composite-format placeholder, which reads as intended only
    ''' after String.Format supplies the item.
    ''' </summary>
    Public Class HowFoundOut
        Public Shared ReadOnly Property ItemNotUnique As String
            Get
                Return "Item '{0}' would create a duplicate item."
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Messages for a camp charge missing its reservation, bill-to reservation or site number.
    ''' </summary>
    Public Class CampCharge
        Public Shared ReadOnly Property ReservationNumberRequired As String
            Get
                Return "Reservation number is required."
            End Get
        End Property

        Public Shared ReadOnly Property BillToReservationNumberRequired As String
            Get
                Return "Bill to reservation number is required."
            End Get
        End Property

        Public Shared ReadOnly Property SiteNumberRequired As String
            Get
                Return "Site number is required."
            End Get
        End Property
    End Class

    ''' <summary>
    ''' CheckOutDateAfterCheckInDate, AdultsNotZero and GuestRequired are the messages thrown by
    ''' ReservationManager.ValidateReservation.
    ''' </summary>
    Public Class Reservation
        Public Shared ReadOnly Property HolidayMinimumStay As String
            Get
                ' The {0} placeholder takes the minimum number of nights through String.Format.
                Return "We are sorry, but we are unable to process your request as entered.  Your requested dates include a holiday.  We require a {0} night minimum stay for all holidays.  Please adjust dates and try again.  Thank you."
            End Get
        End Property

        Public Shared ReadOnly Property NoRatePeriods As String
            Get
                Return "We are sorry, no rate information is available for the dates selected. Please contact us for assistance with this reservation."
            End Get
        End Property

        Public Shared ReadOnly Property CampingUnitRequired As String
            Get
                Return "Camping Unit is a required field."
            End Get
        End Property

        Public Shared ReadOnly Property CheckOutDateAfterCheckInDate As String
            Get
                Return "Check out date must be after the check in date."
            End Get
        End Property

        Public Shared ReadOnly Property AdultsNotZero As String
            Get
                Return "Number of adults must be greater than 0."
            End Get
        End Property

        Public Shared ReadOnly Property GuestRequired As String
            Get
                Return "Guest object is required."
            End Get
        End Property

        Public Shared ReadOnly Property VehicleRequired As String
            Get
                Return "Vehicle object is required."
            End Get
        End Property


    End Class

    ''' <summary>
    ''' Messages thrown by SiteManager.ValidateSite, one for each of its three checks.
    ''' </summary>
    Public Class Site
        Public Shared ReadOnly Property SiteNumberRequired As String
            Get
                Return "Site Number is a required field."
            End Get
        End Property

        Public Shared ReadOnly Property SiteTypeRequired As String
            Get
                Return "Site Type is a required field."
            End Get
        End Property

        Public Shared ReadOnly Property StdOccupancyRequired As String
            Get
                Return "Standard Occupancy is a required field."
            End Get
        End Property
    End Class

End Namespace

Namespace Dialogs

    ''' <summary>
    ''' Dialog prompt text, kept in the Dialogs namespace apart from the validation messages.
    ''' </summary>
    Public Class Messages
        Public Shared ReadOnly Property SaveChanges As String
            Get
                Return "Save Changes?"
            End Get
        End Property
    End Class

End Namespace
End Namespace
