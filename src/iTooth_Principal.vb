Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Data.SqlClient
Imports System.Data
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Text

Public Class iTooth_Identity
    Implements IIdentity

    ' This member variable stores the user name and authentication status
    ' for the current user.
    Private nameValue As String
    Private authenticatedValue As Boolean

    Public ReadOnly Property AuthenticationType() As _
        String Implements System.Security.Principal.IIdentity.AuthenticationType
        Get
            Return "Custom Authentication"
        End Get
    End Property

    Public ReadOnly Property IsAuthenticated() As Boolean _
        Implements System.Security.Principal.IIdentity.IsAuthenticated
        Get
            Return authenticatedValue
        End Get
    End Property

    Public ReadOnly Property Name() As String _
        Implements System.Security.Principal.IIdentity.Name
        Get
            Return nameValue
        End Get
    End Property

    ' Store the user's role membership status.
    Private roleValue As BuiltInRole
    ' Expose the role information through a read-only property.
    Public ReadOnly Property Role() As BuiltInRole
        Get
            Return roleValue
        End Get
    End Property
    '-------------------------------------------------------------------------
    ' iTooth_Identity.New
    '
    ''' <summary>
    ''' Initializes a new instance of the iTooth_Identity object based in on
    ''' user name and password. The New procedure first validates the user 
    ''' name and password against a SQL Server table that contains user 
    ''' names and roles in a procedure named IsValidNameAndPassword. If the 
    ''' user is authenticated, the user name and role information is copied 
    ''' to member variables.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <param name="password"></param>
    ''' <returns></returns>
    '-------------------------------------------------------------------------
    Public Sub New(ByVal name As String, ByVal password As String, ByVal conn As SqlConnection)

        ' Verify that the user name and password match an entry in the 
        ' user name table.
        If IsValidNameAndPassword(name, password, conn) Then
            nameValue = name
            authenticatedValue = True
            roleValue = ds.Tables("Users").Rows(0)("Status")
        Else
            nameValue = ""
            authenticatedValue = False
            roleValue = BuiltInRole.Guest
        End If

    End Sub
    '
    Public ds As New DataSet
    '-------------------------------------------------------------------------
    ' iTooth_Identity.IsValidNameAndPassword
    '
    ''' <summary>
    ''' This routine compares a hash byte array to the bytes stored in the password field.
    ''' 
    ''' A hash is mathematically generated from a string of characters. It is very difficult to generate 
    ''' the same hash from a different string of characters. This makes the hashing process useful for 
    ''' verifying password entries without the need to store them in their original form. In our database, 
    ''' we store the hashed password value that results from calling this function and passing it arguments. 
    ''' It is a very common practice to verify passwords against a hash value in this way in cases where 
    ''' the password may not originally be stored in the database in clear text.
    ''' </summary>
    ''' <param name="username"></param>
    ''' <param name="password"></param>
    ''' <param name="conn"></param>
    ''' <returns></returns>
    '-------------------------------------------------------------------------
    Private Function IsValidNameAndPassword(ByVal username As _
        String, ByVal password As String, ByVal conn As SqlConnection) _
    As Boolean
        Dim hashText As String = GetHashedPassword(username, conn)
        Dim salt As String = GetSalt(username, conn)

        ' Verify the hashed password.
        Try
            Dim plainBytes() As Byte
            Dim trimmedPassword As String = Trim(password)
            plainBytes = Encoding.Unicode.GetBytes(trimmedPassword)
            Dim hashBytes() As Byte
            Dim hash As New SHA1CryptoServiceProvider
            hashBytes = hash.ComputeHash(plainBytes)
            Dim hashedString As String = ""
            hashedString = Convert.ToBase64String(hashBytes)
            hashedString = Security.HashSHA1(password)
            Return hashedString = hashText
        Catch e As Exception
            Return False
        End Try
    End Function
    '-------------------------------------------------------------------------
    ' iTooth_Identity.GetHashedPassword
    '
    ''' <summary>
    ''' Isolate the password field and send back that result
    ''' </summary>
    ''' <param name="username"></param>
    ''' <returns></returns>
    '-------------------------------------------------------------------------
    Private Function GetHashedPassword(ByVal username As String, ByVal conn As SqlConnection) As String
        Dim sql As String = "Select pwd,UserGuid, Status, dbServer from Users where Name = @Name"
        Dim dataAdapt As New SqlDataAdapter(sql, conn)
        dataAdapt.SelectCommand.Parameters.AddWithValue("@Name", If(username, CObj(DBNull.Value)))
        Try
            conn.Open()
            dataAdapt.Fill(ds, "Users")
            If ds.Tables("Users").Rows.Count < 1 Then Return ""
            Return ds.Tables("Users").Rows(0)("pwd")

        Catch e As Exception
            Return ""
        Finally
            conn.Close()
        End Try

    End Function
    Private Function GetSalt(ByVal username As String, ByVal conn As SqlConnection) As String

        Try

            If ds.Tables("Users").Rows.Count < 1 Then Return ""
            Return Convert.ToString(ds.Tables("Users").Rows(0)("UserGuid"))


        Catch e As Exception
            Return ""
        End Try


    End Function

End Class
Public Class iTooth_Principal
    Implements IPrincipal

    Private identityValue As iTooth_Identity
    ' Return the identity information.
    Public ReadOnly Property Identity() As _
    System.Security.Principal.IIdentity _
    Implements System.Security.Principal.IPrincipal.Identity
        Get
            Return identityValue
        End Get
    End Property

    ' Compare the role parameter to the stored role value and return
    ' the result
    Public Function IsInRole(ByVal role As String) As Boolean _
        Implements System.Security.Principal.IPrincipal.IsInRole
        Return role = identityValue.Role.ToString
    End Function
    '-------------------------------------------------------------------------
    ' iTooth_Principal.New
    '
    ''' <summary>
    ''' Initializes a new instance of the iTooth_Principal object by logging in to the database and then 
    ''' creating a new iTooth_Identity object accordingly.
    ''' </summary>
    ''' <param name="con"></param>
    ''' <param name="name"></param>
    ''' <param name="password"></param>
    '-------------------------------------------------------------------------
    Public Sub New(ByVal con As String, ByVal name As String, ByVal password As String)
        ' Retrieve role membership information


        Dim conn As New SqlConnection(con)

        identityValue = New iTooth_Identity(name, password, conn)

    End Sub

End Class
