Imports System.Data.SqlClient
Imports iToothSharedCode

''' <summary>
''' Uses the library as the claims office's programs do, against the stand-ins that run.sh starts:
''' logs a user in, prices a claim line and imports the sample BHF file TX240105.ZIP.
''' </summary>
Module Program
    ''' <summary>
    ''' Claims is read for logins and tariffs, and Edi gets the import folders and mail settings.
    ''' ImportBHF is given both connection strings, Edi first.
    ''' </summary>
    Const Claims As String = "Data Source=127.0.0.1,14330;Initial Catalog=db_iTooth_Prod;User ID=sa;Password=example"
    Const Edi As String = "Data Source=127.0.0.1,14330;Initial Catalog=IToothEDI;User ID=sa;Password=example"

    Sub Main(ByVal args() As String)
        ' pwd must hold Security.HashSHA1 of the password, the form that iTooth_Identity compares
        ' against. Status 544 is BuiltInRole.Administrator, so IsInRole("Administrator") below
        ' prints True.
        Run(Claims, "Insert into Users (Name, pwd, Status, NewPwd) Values ('clerk', @p0, 544, 0)", Security.HashSHA1("s3cret"))
        ' The constructor logs in at once. A wrong name or password gives an unauthenticated
        ' identity with an empty name and the Guest role.
        Dim xUser As New iTooth_Principal(Claims, "clerk", "s3cret")
        Console.WriteLine("User {0}: authenticated {1}, administrator {2}", xUser.Identity.Name, xUser.Identity.IsAuthenticated, xUser.IsInRole("Administrator"))

        Run(Claims, "Insert into listTariff (tTariffCode, dActiveDate, dInActiveDate, FK_id_Dicipline, nTariffNHRPLAmt, fUnits, fTooth, fCharge, tSchemeCode) " &
            "Values ('8101', '2024-01-01', '2024-12-31', 54, 250.00, 'U', 'N', 'T', '10')")
        Console.WriteLine("Tariff 8101, 3 units, 900.00 claimed: {0:0.00}", TariffCalcs.CalcTariffAmt(Claims, "8101", "2024-06-01", "54", 900D, 3D, "10", True))

        ' args(0) must name a base folder. Each path keeps a trailing separator because file names
        ' are appended to it directly, so "/tmp/x" gives "/tmp/x/save/" and then
        ' "/tmp/x/save/TX240105.ZIP".
        Dim xFolders As String() = {"save", "backup", "log"}.Select(Function(f) Path.Combine(args(0), f) & Path.DirectorySeparatorChar).ToArray()
        For Each xFolder In xFolders
            Directory.CreateDirectory(xFolder)
        Next
        ' File.Copy does not overwrite, so a second run into the same folder throws here.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TX240105.ZIP"), xFolders(0) & "TX240105.ZIP")
        Run(Edi, "Insert into tblFTPDetails (Type, System, SaveFolder, BackupFolder, LogFolder, Email, emailTo, emailFrom) " &
            "Values ('BHF', 'DATABASESERVER', @p0, @p1, @p2, 1, 'office@claims.example', 'edi@claims.example')", xFolders(0), xFolders(1), xFolders(2))
        Run(Edi, "Insert into tblMailSettings (tServer, tSender, tUser, tPassword) Values ('127.0.0.1', 'ServerMail', 'edi', 'secret')")
        BHFimport.ImportBHF(Edi, Claims, "BHF", True)
        For Each xPractice In BHFimport.AddedPractices
            Console.WriteLine("Practice added: " & xPractice.ToString())
        Next
    End Sub

    Private Sub Run(ByVal xCon As String, ByVal xSql As String, ByVal ParamArray xValues() As Object)
        Using c As New SqlConnection(xCon), xCmd As New SqlCommand(xSql, c)
            For i As Integer = 0 To xValues.Length - 1
                xCmd.Parameters.AddWithValue("@p" & i, xValues(i))
            Next
            c.Open()
            xCmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
