Imports System.IO
Imports System.Security.Cryptography


Namespace SelteRen

''' <summary>
''' Represents an off-line license. It can be encrypted / decrypted directly using EncryptToFile(FilePath As String) and DecryptFromFile(FilePath As String).
''' </summary>
<Serializable()> _
Public Class EncryptedOfflineLicense

#Region "Take License"
    Private _ActivationEmail As String
    Private _ComputerID As String
#End Region

#Region "Product Identification"
    ''' <summary>
    ''' Get or set the license owner's email to associate to this license record
    ''' </summary>
    Public Property ActivationEmail As String
        Get
            Return _ActivationEmail
        End Get
        Set(value As String)
            _ActivationEmail = value
        End Set
    End Property

    Private _ProductID As Guid
    ''' <summary>
    ''' Get or set the ID of the related product
    ''' </summary>
    Public Property ProductID As Guid
        Get
            Return _ProductID
        End Get
        Set(value As Guid)
            _ProductID = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set the id of the current client computer
    ''' </summary>
    Public Property ComputerID As String
        Get
            Return _ComputerID
        End Get
        Set(value As String)
            _ComputerID = value
        End Set
    End Property

    Private _EndDate As Date
    ''' <summary>
    ''' Get or set the date at which this license will be invalid
    ''' </summary>
    Public Property EndDate As Date
        Get
            Return _EndDate
        End Get
        Set(value As Date)
            _EndDate = value
        End Set
    End Property

    Private _ProductKey As String
    ''' <summary>
    ''' Get or set the encrypted product key
    ''' </summary>
    Public Property ProductKey As String
        Get
            Return _ProductKey
        End Get
        Set(value As String)
            _ProductKey = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Initializes a new instance of the License class with sample parameters
    ''' </summary>
    Public Sub New()
        _ActivationEmail = "dummy@Nothing.com"
        _ProductID = System.Guid.Empty
        _ComputerID = "ThisIsAComputerID"
        _EndDate = Nothing
        _ProductKey = String.Empty
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the License class with given parameters
    ''' </summary>
    ''' <param name="ActivationEmail">The activation email that has to be associated to the current licenses removal</param>
    ''' <param name="ProductID">The concerned product ID</param>
    ''' <param name="ComputerID">The associated computer's identifier</param>
    ''' <param name="EndDate">The last day at which the current license will be recognized as valid</param>
    ''' <param name="ProductKey">The encrypted product key to associate to this license</param>
    Public Sub New(ActivationEmail As String, ProductID As System.Guid, ComputerID As String, EndDate As Date, ProductKey As String)
        _ActivationEmail = ActivationEmail
        _ProductID = ProductID
        _ComputerID = ComputerID
        _EndDate = EndDate
        _ProductKey = ProductKey
    End Sub

    ''' <summary>
    ''' Encrypt the current license to file using a specific encryption algorithm
    ''' </summary>
    ''' <param name="FilePath">The path to the file that has to contain the encrypted license</param>
    ''' <returns></returns>
    Public Function EncryptToFile(FilePath As String) As Boolean

        ' Prepare a cryptographic object
        Dim Encrypter As New Selteren_WebAndCryptography.TripleEncryption("<license-encryption-key>")

        Try ' To encrypt the file
            ' Serialize the current object to text format
            Dim MSerialized As String = SelteRen_DotNetExtensions.Serialize(Of EncryptedOfflineLicense)(Me)

            ' Encrypt that object
            Dim MEncrytpted As String = Encrypter.EncryptData(MSerialized)

            ' Write file
            My.Computer.FileSystem.WriteAllText(FilePath, MEncrytpted, False)

            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Decrypt a license from file
    ''' </summary>
    ''' <param name="FilePath">The path of the encrypted license file</param>
    ''' <returns></returns>
    Public Shared Function DecryptFromFile(FilePath As String) As EncryptedOfflineLicense

        If Not File.Exists(FilePath) Then Return Nothing

        ' Prepare a cryptographic object
        Dim Encrypter As New Selteren_WebAndCryptography.TripleEncryption("<license-encryption-key>")

        Try

            'Read the file containing the encrypted license
            Dim MEncrypted As String = My.Computer.FileSystem.ReadAllText(FilePath)

            'Decrypt the data and decode the license
            Dim MDecrypted As String = Encrypter.DecryptData(MEncrypted)

            'Finally deserialize
            Return SelteRen_DotNetExtensions.Deserialize(Of EncryptedOfflineLicense)(MDecrypted, "Impossible to read the data")

        Catch CEx As CryptographicException
            Return Nothing

        End Try
    End Function

End Class

End Namespace
