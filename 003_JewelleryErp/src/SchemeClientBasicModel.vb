''' <summary>
''' Bindable customer record holding identity, contact, ID-number, address and birth-date fields.
''' Each setter stores the value and raises its notice. Address1, Address2 and Pin are aliases: they
''' read the same fields as AddressLine1, AddressLine2 and Pincode, and they write through those
''' setters, so both names and FullAddress are notified from one place. Every address-part setter
''' raises "FullAddress", because that text is composed on each read.
''' </summary>
Public Class SchemeClientBasicModel
    Inherits ViewModelBase

#Region "Properties"

    ''' <summary>
    ''' Zero until assigned; setters here raise notices even for unchanged values.
    ''' </summary>
    Private _clientId As Integer
    Public Property ClientId As Integer
        Get
            Return _clientId
        End Get
        Set(value As Integer)
            _clientId = value
            OnPropertyChanged("ClientId")
        End Set
    End Property

    ' Account identification
    Private _egCode As String = ""
    Public Property EgCode As String
        Get
            Return _egCode
        End Get
        Set(value As String)
            _egCode = value
            OnPropertyChanged("EgCode")
        End Set
    End Property

    Private _customerName As String = ""
    Public Property CustomerName As String
        Get
            Return _customerName
        End Get
        Set(value As String)
            _customerName = value
            OnPropertyChanged("CustomerName")
        End Set
    End Property

    ' Phone numbers
    Private _mobileNumber As String = ""
    Public Property MobileNumber As String
        Get
            Return _mobileNumber
        End Get
        Set(value As String)
            _mobileNumber = value
            OnPropertyChanged("MobileNumber")
        End Set
    End Property

    Private _alternateMobile As String = ""
    Public Property AlternateMobile As String
        Get
            Return _alternateMobile
        End Get
        Set(value As String)
            _alternateMobile = value
            OnPropertyChanged("AlternateMobile")
        End Set
    End Property

    Private _email As String = ""
    Public Property Email As String
        Get
            Return _email
        End Get
        Set(value As String)
            _email = value
            OnPropertyChanged("Email")
        End Set
    End Property

    Private _panNumber As String = ""
    Public Property PanNumber As String
        Get
            Return _panNumber
        End Get
        Set(value As String)
            _panNumber = value
            OnPropertyChanged("PanNumber")
        End Set
    End Property

    Private _aadhaarNumber As String = ""
    Public Property AadhaarNumber As String
        Get
            Return _aadhaarNumber
        End Get
        Set(value As String)
            _aadhaarNumber = value
            OnPropertyChanged("AadhaarNumber")
        End Set
    End Property

    ' Address fields
    Private _addressLine1 As String = ""
    Public Property AddressLine1 As String
        Get
            Return _addressLine1
        End Get
        Set(value As String)
            _addressLine1 = value
            OnPropertyChanged("AddressLine1")
            ' The alias Address1 reads this same field, so it must be notified too or bindings on
            ' the alias would show stale text.
            OnPropertyChanged("Address1")
            OnPropertyChanged("FullAddress")
        End Set
    End Property

    ' Alias property for XAML compatibility
    Public Property Address1 As String
        Get
            ' Reads the field directly. Writes go through AddressLine1 so that all three notices
            ' come from a single setter.
            Return _addressLine1
        End Get
        Set(value As String)
            ' Assigning through the property rather than the field is what makes the AddressLine1
            ' notices fire for writes made under the alias name.
            AddressLine1 = value
        End Set
    End Property

    Private _addressLine2 As String = ""
    Public Property AddressLine2 As String
        Get
            Return _addressLine2
        End Get
        Set(value As String)
            _addressLine2 = value
            OnPropertyChanged("AddressLine2")
            OnPropertyChanged("Address2")
            OnPropertyChanged("FullAddress")
        End Set
    End Property

    ' Alias property for XAML compatibility
    Public Property Address2 As String
        Get
            Return _addressLine2
        End Get
        Set(value As String)
            AddressLine2 = value
        End Set
    End Property

    Private _address3 As String = ""
    Public Property Address3 As String
        Get
            Return _address3
        End Get
        Set(value As String)
            _address3 = value
            OnPropertyChanged("Address3")
            ' Address3 has no alias, so only its own name and FullAddress are notified.
            OnPropertyChanged("FullAddress")
        End Set
    End Property

    Private _post As String = ""
    Public Property Post As String
        Get
            Return _post
        End Get
        Set(value As String)
            _post = value
            OnPropertyChanged("Post")
            OnPropertyChanged("FullAddress")
        End Set
    End Property

    Private _district As String = ""
    Public Property District As String
        Get
            Return _district
        End Get
        Set(value As String)
            _district = value
            OnPropertyChanged("District")
            OnPropertyChanged("FullAddress")
        End Set
    End Property

    Private _city As String = ""
    Public Property City As String
        Get
            Return _city
        End Get
        Set(value As String)
            _city = value
            OnPropertyChanged("City")
            OnPropertyChanged("FullAddress")
        End Set
    End Property

    Private _state As String = ""
    Public Property State As String
        Get
            Return _state
        End Get
        Set(value As String)
            _state = value
            OnPropertyChanged("State")
            OnPropertyChanged("FullAddress")
        End Set
    End Property

    Private _pincode As String = ""
    Public Property Pincode As String
        Get
            Return _pincode
        End Get
        Set(value As String)
            _pincode = value
            OnPropertyChanged("Pincode")
            ' Pin is an alias over _pincode, so both names are notified along with FullAddress.
            OnPropertyChanged("Pin")
            OnPropertyChanged("FullAddress")
        End Set
    End Property

    ' Alias property for compatibility with areas using "Pin" instead of "Pincode"
    Public Property Pin As String
        Get
            Return _pincode
        End Get
        Set(value As String)
            ' Routing through Pincode keeps the notices for Pincode, Pin and FullAddress in one
            ' place.
            Pincode = value
        End Set
    End Property


    ' Other fields
    Private _dob As Date?
    Public Property Dob As Date?
        Get
            Return _dob
        End Get
        Set(value As Date?)
            _dob = value
            OnPropertyChanged("Dob")
        End Set
    End Property

    ' Helper property to get formatted full address
    Public ReadOnly Property FullAddress As String
        Get
            ' Parts are added in order without trimming. Only the pincode gets a label ("PIN: ");
            ' the post text is added bare. If every part is blank the result is "".
            Dim parts As New List(Of String)
            If Not String.IsNullOrWhiteSpace(Address1) Then parts.Add(Address1)
            If Not String.IsNullOrWhiteSpace(Address2) Then parts.Add(Address2)
            If Not String.IsNullOrWhiteSpace(Address3) Then parts.Add(Address3)
            If Not String.IsNullOrWhiteSpace(Post) Then parts.Add(Post)
            If Not String.IsNullOrWhiteSpace(District) Then parts.Add(District)
            ' City is skipped when it matches District ignoring case. For example, District
            ' "Chennai" with City "CHENNAI" adds the name only once. The District setter already
            ' raises "FullAddress", so this check is re-run whenever either value changes.
            If Not String.IsNullOrWhiteSpace(City) AndAlso Not String.Equals(City, District, StringComparison.OrdinalIgnoreCase) Then parts.Add(City)
            If Not String.IsNullOrWhiteSpace(State) Then parts.Add(State)
            If Not String.IsNullOrWhiteSpace(Pincode) Then parts.Add($"PIN: {Pincode}")
            Return String.Join(", ", parts)
        End Get
    End Property

#End Region
End Class
