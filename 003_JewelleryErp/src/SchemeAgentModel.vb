' Bindable record for a scheme agent, holding identity, address, contact, date, photo, commission
' and status fields. Each setter stores the value and then raises a change notice by name. Two
' properties are composed on every read instead of stored: the Address text from the address
' parts, and PhotoImage from either a base64 string or a file path. Because of this, each
' address-part setter also raises "Address", and both photo setters raise "PhotoImage" and
' "HasPhoto". ToString gives the text shown when an agent sits in a list or combo box.
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.IO

''' <summary>
''' Model class for scheme agent/person (Scheme Advisor).
''' Holds address and contact fields plus agent-specific fields like Photo, DOB, DOJ, Commission.
''' </summary>
Public Class SchemeAgentModel
    Inherits ViewModelBase

#Region "Properties"

    ''' <summary>
    ''' Zero until a value is assigned.
    ''' </summary>
    Private _agentId As Integer

    Public Property AgentId As Integer
        Get
            Return _agentId
        End Get
        Set(value As Integer)
            ' These setters assign unconditionally, so every assignment raises the notice, even
            ' when the new value equals the old one.
            _agentId = value
            OnPropertyChanged("AgentId")
        End Set
    End Property

    ' Agent identification
    Private _agCode As String = ""
    Public Property AgCode As String
        Get
            Return _agCode
        End Get
        Set(value As String)
            _agCode = value
            OnPropertyChanged("AgCode")
        End Set
    End Property

    Private _agentName As String = ""
    Public Property AgentName As String
        Get
            Return _agentName
        End Get
        Set(value As String)
            _agentName = value
            OnPropertyChanged("AgentName")
        End Set
    End Property

    Private _branch As String = ""
    Public Property Branch As String
        Get
            Return _branch
        End Get
        Set(value As String)
            _branch = value
            OnPropertyChanged("Branch")
        End Set
    End Property

    ' Address fields
    Private _address1 As String = ""
    Public Property Address1 As String
        Get
            Return _address1
        End Get
        Set(value As String)
            _address1 = value
            OnPropertyChanged("Address1")
            ' Address is rebuilt from the parts on each read, so every part setter must raise
            ' "Address" for a bound display to refresh. Any new address part needs the same line.
            OnPropertyChanged("Address")
        End Set
    End Property

    Private _address2 As String = ""
    Public Property Address2 As String
        Get
            Return _address2
        End Get
        Set(value As String)
            _address2 = value
            OnPropertyChanged("Address2")
            OnPropertyChanged("Address")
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
            OnPropertyChanged("Address")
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
            OnPropertyChanged("Address")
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
            OnPropertyChanged("Address")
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
            OnPropertyChanged("Address")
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
            OnPropertyChanged("Address")
        End Set
    End Property

    ' Composed address for display
    Public Property Address As String
        Get
            Dim parts As New List(Of String)
            If Not String.IsNullOrWhiteSpace(Address1) Then parts.Add(Address1.Trim())
            If Not String.IsNullOrWhiteSpace(Address2) Then parts.Add(Address2.Trim())
            If Not String.IsNullOrWhiteSpace(Address3) Then parts.Add(Address3.Trim())
            If Not String.IsNullOrWhiteSpace(Post) Then parts.Add("PO: " & Post.Trim())
            If Not String.IsNullOrWhiteSpace(District) Then parts.Add(District.Trim())
            If Not String.IsNullOrWhiteSpace(State) Then parts.Add(State.Trim())
            If Not String.IsNullOrWhiteSpace(Pincode) Then parts.Add("PIN: " & Pincode.Trim())
            Return If(parts.Count > 0, String.Join(", ", parts), "")
        End Get
        Set(value As String)
            ' The setter stores nothing unless Address1 is blank and the incoming text is not. In
            ' every other case the value is discarded. It writes the field directly, so only the
            ' "Address" notice is raised here.
            If Not String.IsNullOrWhiteSpace(value) AndAlso String.IsNullOrWhiteSpace(Address1) Then
                _address1 = value.Trim()
            End If
            ' This notice is raised even when nothing was stored, so bound controls re-read the
            ' composed text and drop any edit that was ignored.
            OnPropertyChanged("Address")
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

    ' Date of Birth (optional)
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

    ' Date of Joining (default today)
    Private _doj As Date? = Date.Today
    ''' <summary>
    ''' The field initializer runs for each new instance, so the default is the date on which that
    ''' object was created.
    ''' </summary>
    Public Property Doj As Date?
        Get
            Return _doj
        End Get
        Set(value As Date?)
            _doj = value
            OnPropertyChanged("Doj")
        End Set
    End Property

    ' Photo stored as base64 string
    Private _photoBase64 As String = ""
    Public Property PhotoBase64 As String
        Get
            Return _photoBase64
        End Get
        Set(value As String)
            _photoBase64 = value
            OnPropertyChanged("PhotoBase64")
            ' PhotoImage and HasPhoto both depend on this value and are computed on read, so they
            ' need their own notices.
            OnPropertyChanged("PhotoImage")
            OnPropertyChanged("HasPhoto")
        End Set
    End Property

    ' Photo file path (used during edit to load existing photo)
    Private _photoPath As String = ""
    Public Property PhotoPath As String
        Get
            Return _photoPath
        End Get
        Set(value As String)
            _photoPath = value
            OnPropertyChanged("PhotoPath")
            OnPropertyChanged("PhotoImage")
            OnPropertyChanged("HasPhoto")
        End Set
    End Property

    Public ReadOnly Property HasPhoto As Boolean
        Get
            ' This checks only that either string is non-empty. It does not check that the base64
            ' decodes or that the file exists, so HasPhoto can be True while PhotoImage returns
            ' Nothing.
            Return Not String.IsNullOrEmpty(PhotoBase64) OrElse Not String.IsNullOrEmpty(PhotoPath)
        End Get
    End Property

    ' Convert base64 or file path to ImageSource (from either source)
    Public ReadOnly Property PhotoImage As ImageSource
        Get
            ' Priority 1: Check base64 string
            If Not String.IsNullOrEmpty(PhotoBase64) Then
                Try
                    ' Malformed base64 throws here. The empty Catch below then lets the code try
                    ' PhotoPath instead of failing.
                    Dim imageBytes As Byte() = Convert.FromBase64String(PhotoBase64)
                    Using stream As New MemoryStream(imageBytes)
                        Dim bitmap As New BitmapImage()
                        bitmap.BeginInit()
                        ' OnLoad makes EndInit read all the bytes at once, so the bitmap stays
                        ' usable after the Using block disposes the stream.
                        bitmap.CacheOption = BitmapCacheOption.OnLoad
                        bitmap.StreamSource = stream
                        bitmap.EndInit()
                        ' Freezing makes the image read-only and usable from other threads. The
                        ' getter does not cache, so each read decodes a new bitmap.
                        bitmap.Freeze()
                        Return bitmap
                    End Using
                Catch
                    ' Fall through to check path
                End Try
            End If

            ' Priority 2: Check photo file path (for editing existing agents)
            If Not String.IsNullOrEmpty(PhotoPath) AndAlso File.Exists(PhotoPath) Then
                Try
                    Dim bitmap As New BitmapImage()
                    bitmap.BeginInit()
                    bitmap.CacheOption = BitmapCacheOption.OnLoad
                    ' With OnLoad the file is read once and not held open afterwards. A relative
                    ' path is rejected by UriKind.Absolute, and that error lands in the Catch
                    ' below.
                    bitmap.UriSource = New Uri(PhotoPath, UriKind.Absolute)
                    bitmap.EndInit()
                    bitmap.Freeze()
                    Return bitmap
                Catch
                    ' A failure on the path source ends the lookup; there is no further fallback.
                    Return Nothing
                End Try
            End If

            Return Nothing
        End Get
    End Property

    ' Commission percentage
    Private _commissionPct As Decimal = 0D
    ''' <summary>
    ''' No range check is applied, so any Decimal is stored as given.
    ''' </summary>
    Public Property CommissionPct As Decimal
        Get
            Return _commissionPct
        End Get
        Set(value As Decimal)
            _commissionPct = value
            OnPropertyChanged("CommissionPct")
        End Set
    End Property

    ' Status
    Private _status As String = "Active"
    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            _status = value
            OnPropertyChanged("Status")
        End Set
    End Property

#End Region

    ' Override ToString for combo box display
    Public Overrides Function ToString() As String
        ' Gives, for example, "ABC (A01)" for AgentName "ABC" and AgCode "A01". With both fields
        ' empty the result is " ()".
        Return $"{AgentName} ({AgCode})"
    End Function
End Class
