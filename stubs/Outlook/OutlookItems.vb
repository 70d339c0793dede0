' Stands in for Outlook's item types: the properties that the add-in's processors read, with
' Outlook's unset date 1/1/4501, Class values, and Save and Delete changing their folder.
Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' The properties that Outlook's items share.
    ''' </summary>
    Public MustInherit Class OutlookItem
        Friend Shared ReadOnly NoDate As Date = #1/1/4501#
        Friend Folder As MAPIFolder
        Private _entryID As String

        Public MustOverride ReadOnly Property [Class] As OlObjectClass

        ''' <summary>
        ''' Given when the item joins a folder.
        ''' </summary>
        Public Property EntryID As String
            Get
                Return _entryID
            End Get
            Friend Set(value As String)
                _entryID = value
            End Set
        End Property

        Public Property Subject As String
        Public Property Body As String
        Public Property BillingInformation As String
        Public Property Categories As String
        Public Property Companies As String
        Public Property ConversationIndex As String
        Public Property ConversationTopic As String
        Public Property Mileage As String
        ''' <summary>
        ''' CreationTime and LastModificationTime are read-only in Outlook but settable here; Save
        ''' fills CreationTime only while it is still 1/1/4501 and overwrites LastModificationTime
        ''' on every call.
        ''' </summary>
        Public Property CreationTime As Date = NoDate
        Public Property LastModificationTime As Date = NoDate
        Public Property DownloadState As Integer = 1
        Public Property Importance As Integer = 1
        Public Property Sensitivity As Integer
        ''' <summary>
        ''' Size and Saved are read-only in Outlook, which works them out itself; here both are
        ''' plain settable values, and Size stays 0 unless set.
        ''' </summary>
        Public Property Size As Integer
        Public Property NoAging As Boolean
        Public Property UnRead As Boolean
        Public Property Saved As Boolean

        Public Overridable Sub Save()
            Dim now As Date = DateAndTime.Now
            If CreationTime = NoDate Then CreationTime = now
            LastModificationTime = now
            Saved = True
            Folder.Store(Me)
        End Sub

        Public Sub Delete()
            Folder.Remove(Me)
        End Sub
    End Class

    Public Class MailItem
        Inherits OutlookItem

        Public Overrides ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olMail
        Public Property FlagRequest As String
        Public Property FlagStatus As Integer
        Public Property HTMLBody As String
        Public Property ReadReceiptRequested As Boolean
        Public Property ReceivedByName As String
        Public Property ReceivedOnBehalfOfName As String
        ''' <summary>
        ''' ReceivedTime, Sent and SentOn are read-only in Outlook but settable here, and Save below
        ''' fills ReceivedTime from the clock whenever it is still unset.
        ''' </summary>
        Public Property ReceivedTime As Date = NoDate
        Public Property SenderEmailAddress As String
        Public Property SenderEmailType As String
        Public Property SenderName As String
        Public Property Sent As Boolean
        Public Property SentOn As Date = NoDate
        Public Property SentOnBehalfOfName As String
        Public Property [To] As String
        Public Property VotingOptions As String
        Public Property VotingResponse As String

        ''' <summary>
        ''' A mail is received when it first joins a folder, unless it says otherwise.
        ''' </summary>
        Public Overrides Sub Save()
            If ReceivedTime = NoDate Then ReceivedTime = DateAndTime.Now
            MyBase.Save()
        End Sub
    End Class

    ''' <summary>
    ''' A recurring appointment repeats every RecurrenceIntervalDays days, RecurrenceOccurrences
    ''' times, or without end when that is 0; its occurrences share its EntryID.
    ''' </summary>
    Public Class AppointmentItem
        Inherits OutlookItem

        Public Overrides ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olAppointment
        Public Property AllDayEvent As Boolean
        Public Property BusyStatus As Integer = 2
        Public Property Start As Date = NoDate
        Public Property [End] As Date = NoDate
        Public Property Location As String
        Public Property Organizer As String
        Public Property ReminderMinutesBeforeStart As Integer = 15
        Public Property ReminderSet As Boolean
        Public Property Resources As String
        Public Property IsRecurring As Boolean
        ''' <summary>
        ''' Outlook has no such properties and gives recurrence through GetRecurrencePattern; here a
        ''' recurrence is only a day interval and an occurrence count.
        ''' </summary>
        Public Property RecurrenceIntervalDays As Integer = 1
        Public Property RecurrenceOccurrences As Integer

        ''' <summary>
        ''' Minutes from Start to End.
        ''' </summary>
        Public ReadOnly Property Duration As Integer
            Get
                ' Outlook lets Duration be set, which moves End; here it is read-only and only
                ' worked out, so a Start of 9:00 and an End of 10:30 give 90.
                Return CInt((Me.End - Start).TotalMinutes)
            End Get
        End Property

        Friend Iterator Function Occurrences() As IEnumerable(Of Object)
            If Not IsRecurring Then
                Yield Me
                Return
            End If
            Dim index As Integer = 0
            Do While RecurrenceOccurrences = 0 OrElse index < RecurrenceOccurrences
                Dim occurrence As AppointmentItem = CType(MemberwiseClone(), AppointmentItem)
                occurrence.Start = Start.AddDays(index * RecurrenceIntervalDays)
                occurrence.End = Me.End.AddDays(index * RecurrenceIntervalDays)
                Yield occurrence
                index += 1
            Loop
        End Function
    End Class

    ''' <summary>
    ''' The name forms that Outlook derives are built from the name parts.
    ''' </summary>
    Public Class ContactItem
        Inherits OutlookItem

        Private _fullName As String

        Public Overrides ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olContact
        Public Property Anniversary As Date = NoDate
        Public Property Birthday As Date = NoDate
        Public Property AssistantName As String
        Public Property BusinessAddress As String
        Public Property BusinessAddressCity As String
        Public Property BusinessAddressCountry As String
        Public Property BusinessAddressPostalCode As String
        Public Property BusinessAddressPostOfficeBox As String
        Public Property BusinessAddressState As String
        Public Property BusinessAddressStreet As String
        Public Property BusinessFaxNumber As String
        Public Property BusinessHomePage As String
        Public Property BusinessTelephoneNumber As String
        Public Property CompanyMainTelephoneNumber As String
        Public Property CompanyName As String
        Public Property Department As String
        Public Property Email1Address As String
        Public Property Email1AddressType As String
        Public Property Email1DisplayName As String
        Public Property Email1EntryID As String
        Public Property Email2Address As String
        Public Property Email2AddressType As String
        Public Property Email2DisplayName As String
        Public Property Email2EntryID As String
        Public Property Email3Address As String
        Public Property Email3AddressType As String
        Public Property Email3DisplayName As String
        Public Property Email3EntryID As String
        Public Property FirstName As String
        Public Property Initials As String
        Public Property JobTitle As String
        Public Property LastName As String
        Public Property MailingAddress As String
        Public Property MailingAddressCity As String
        Public Property MailingAddressCountry As String
        Public Property MailingAddressPostalCode As String
        Public Property MailingAddressPostOfficeBox As String
        Public Property MailingAddressState As String
        Public Property MailingAddressStreet As String
        Public Property ManagerName As String
        Public Property MiddleName As String
        Public Property MobileTelephoneNumber As String
        Public Property NetMeetingAlias As String
        Public Property NetMeetingServer As String
        Public Property NickName As String
        Public Property OfficeLocation As String
        Public Property PagerNumber As String
        Public Property PersonalHomePage As String
        Public Property PrimaryTelephoneNumber As String
        Public Property Profession As String
        Public Property SelectedMailingAddress As Integer
        Public Property Spouse As String
        Public Property Suffix As String
        Public Property TelexNumber As String
        Public Property Title As String
        Public Property WebPage As String

        Private Shared Function Joined(separator As String, ParamArray parts() As String) As String
            Return String.Join(separator, parts.Where(Function(p) p <> ""))
        End Function

        ''' <summary>
        ''' Built from the name parts until it is set.
        ''' </summary>
        Public Property FullName As String
            Get
                ' Setting FullName in Outlook also splits it into the name parts; here it is only
                ' stored, the parts keep their values, and the stored text wins over joining them.
                Return If(_fullName, Joined(" ", FirstName, MiddleName, LastName, Suffix))
            End Get
            Set(value As String)
                _fullName = value
            End Set
        End Property

        Public Property FileAs As String
            Get
                Return If(_fileAs, LastNameAndFirstName)
            End Get
            Set(value As String)
                _fileAs = value
            End Set
        End Property
        Private _fileAs As String

        Public ReadOnly Property LastNameAndFirstName As String
            Get
                Return Joined(", ", LastName, FirstName)
            End Get
        End Property

        Public ReadOnly Property LastFirstAndSuffix As String
            Get
                Return Joined(" ", LastNameAndFirstName, Suffix)
            End Get
        End Property

        Public ReadOnly Property LastFirstNoSpace As String
            Get
                Return LastName & FirstName
            End Get
        End Property

        Public ReadOnly Property LastFirstNoSpaceAndSuffix As String
            Get
                Return Joined(" ", LastFirstNoSpace, Suffix)
            End Get
        End Property

        Public ReadOnly Property LastFirstNoSpaceCompany As String
            Get
                Return Joined(" ", LastFirstNoSpace, CompanyName)
            End Get
        End Property

        Public ReadOnly Property LastFirstSpaceOnly As String
            Get
                Return Joined(" ", LastName, FirstName)
            End Get
        End Property

        Public ReadOnly Property LastFirstSpaceOnlyCompany As String
            Get
                Return Joined(" ", LastFirstSpaceOnly, CompanyName)
            End Get
        End Property

        Public ReadOnly Property CompanyAndFullName As String
            Get
                Return Joined(" ", CompanyName, FullName)
            End Get
        End Property

        Public ReadOnly Property CompanyLastFirstNoSpace As String
            Get
                Return Joined(" ", CompanyName, LastFirstNoSpace)
            End Get
        End Property

        Public ReadOnly Property CompanyLastFirstSpaceOnly As String
            Get
                Return Joined(" ", CompanyName, LastFirstSpaceOnly)
            End Get
        End Property

        Public ReadOnly Property FullNameAndCompany As String
            Get
                Return Joined(" ", FullName, CompanyName)
            End Get
        End Property
    End Class

    Public Class TaskItem
        Inherits OutlookItem

        Public Overrides ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olTask
        Public Property ActualWork As Integer
        Public Property AutoResolvedWinner As Boolean
        Public Property CardData As String
        Public Property Complete As Boolean
        Public Property ContactNames As String
        Public Property Contacts As String
        Public Property DateCompleted As Date = NoDate
        Public Property DelegationState As Integer
        Public Property Delegator As String
        Public Property DueDate As Date = NoDate
        Public Property IsConflict As Boolean
        Public Property IsRecurring As Boolean
        Public Property Ordinal As Integer
        Public Property Owner As String
        Public Property Ownership As Integer
        Public Property PercentComplete As Integer
        Public Property ReminderOverrideDefault As Boolean
        Public Property ReminderPlaySound As Boolean
        Public Property ReminderSet As Boolean
        Public Property ReminderSoundFile As String
        Public Property ReminderTime As Date = NoDate
        Public Property ResponseState As Integer
        Public Property Role As String
        Public Property SchedulePlusPriority As String
        Public Property StartDate As Date = NoDate
        Public Property Status As Integer
        Public Property StatusOnCompletionRecipients As String
        Public Property StatusUpdateRecipients As String
        Public Property TeamTask As Boolean
        Public Property TotalWork As Integer
    End Class

    Public Class NoteItem
        Inherits OutlookItem

        Public Overrides ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olNote
    End Class
End Namespace
