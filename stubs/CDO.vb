' Stand-in for CDO for Exchange (CDO): mailboxes and appointments over the item files of the store
' stand-in (Store.vb). The mailbox of alias@domain is <domain>/MBX/<alias>, its calendar
' <domain>/MBX/<alias>/Calendar. Appointment times are local; the store keeps UTC.

Namespace CDO

    Public Interface IMailbox
        ''' <summary>The calendar folder's URL, or "" when the mailbox folder does not exist.</summary>
        ReadOnly Property Calendar As String
    End Interface

    Friend Class Mailbox
        Implements IMailbox
        Friend Folder As String

        Public ReadOnly Property Calendar As String Implements IMailbox.Calendar
            Get
                If Not Directory.Exists(PathOf(Folder)) Then Return ""
                Return Folder & "/Calendar"
            End Get
        End Property
    End Class

    Public Class PersonClass
        Public ReadOnly Property DataSource As New PersonSource

        Public Class PersonSource
            Friend Address As String

            ''' <summary>Opens the person by "mailto:alias@domain".</summary>
            Public Sub Open(ByVal Source As String)
                Address = Source.Substring(Source.IndexOf(":"c) + 1)
            End Sub
        End Class

        ''' <summary>
        ''' Only IMailbox is served; CDO's Person also hands out other interfaces such as IPerson,
        ''' which throw in this stub.
        ''' </summary>
        Public Function GetInterface(ByVal Name As String) As Object
            If Name <> "IMailbox" Then Throw New ArgumentException("No interface " & Name)
            Dim parts() As String = DataSource.Address.Split("@"c)
            Return New Mailbox With {.Folder = UrlPrefix & parts(1) & "/MBX/" & parts(0)}
        End Function
    End Class

    Public Class Attendee
        Public Property Address As String
    End Class

    ''' <summary>The attendees of an appointment, counted from 1.</summary>
    Public Class Attendees
        Private ReadOnly Addresses As List(Of String)

        Friend Sub New(ByVal addresses As List(Of String))
            Me.Addresses = addresses
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Attendee
            Get
                Return New Attendee With {.Address = Addresses(Index - 1)}
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Addresses.Count
            End Get
        End Property
    End Class

    Public Class Appointment
        Friend Item As New StoreItem
        Public ReadOnly Property DataSource As AppointmentSource

        Public Sub New()
            DataSource = New AppointmentSource(Me)
        End Sub

        Public Class AppointmentSource
            Private ReadOnly Owner As Appointment

            Friend Sub New(ByVal owner As Appointment)
                Me.Owner = owner
            End Sub

            Public ReadOnly Property SourceURL As String
                Get
                    Return UrlOf(Owner.Item.FilePath)
                End Get
            End Property

            ''' <summary>
            ''' ActiveConnection, Mode, CreateOptions and Options are all ignored, where CDO passes
            ''' them to the store.
            ''' </summary>
            Public Sub Open(ByVal Source As String, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal Mode As Integer = 0, _
                            Optional ByVal CreateOptions As Integer = 0, Optional ByVal Options As Integer = 0)
                Owner.Item = StoreItem.Load(PathOf(Source))
            End Sub

            Public Sub Save()
                Owner.Item.Save()
            End Sub

            ''' <summary>Saves the appointment as a new item, with a new UID, in the folder.</summary>
            Public Sub SaveToContainer(ByVal ContainerURL As String)
                Dim uid As String = Guid.NewGuid().ToString()
                Owner.Item.SetValue(UidProperty, uid)
                Owner.Item.FilePath = Path.Combine(PathOf(ContainerURL), uid & ".EML")
                Owner.Item.Save()
            End Sub
        End Class

        Public Function Fields(ByVal Name As String) As Field
            Return Item.Field(Name)
        End Function

        Public Property Subject As String
            Get
                Return Nz(Item.GetValue("urn:schemas:mailheader:subject"))
            End Get
            Set(ByVal value As String)
                Item.SetValue("urn:schemas:mailheader:subject", value)
            End Set
        End Property

        Public Property TextBody As String
            Get
                Return Nz(Item.GetValue("urn:schemas:httpmail:textdescription"))
            End Get
            Set(ByVal value As String)
                Item.SetValue("urn:schemas:httpmail:textdescription", value)
            End Set
        End Property

        Public Property StartTime As Date
            Get
                Return CDate(Item.GetValue("urn:schemas:calendar:dtstart")).ToLocalTime()
            End Get
            Set(ByVal value As Date)
                Item.SetValue("urn:schemas:calendar:dtstart", Date.SpecifyKind(value, DateTimeKind.Local))
            End Set
        End Property

        Public Property EndTime As Date
            Get
                Return CDate(Item.GetValue("urn:schemas:calendar:dtend")).ToLocalTime()
            End Get
            Set(ByVal value As Date)
                Item.SetValue("urn:schemas:calendar:dtend", Date.SpecifyKind(value, DateTimeKind.Local))
            End Set
        End Property

        Public ReadOnly Property Attendees As Attendees
            Get
                Return New Attendees(Item.Attendees)
            End Get
        End Property

        Private Shared Function Nz(ByVal value As Object) As String
            Return If(IsDBNull(value), "", CStr(value))
        End Function
    End Class

End Namespace
