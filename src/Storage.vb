Imports System.Text.Json
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Handles reading and writing tracker data and avatars in a per-user AppData folder.
''' </summary>
Public Module Storage

    Public Const ShadowBanDays As Integer = 5

    ''' <summary>
    ''' Case-insensitive names let the file's property names match regardless of their casing.
    ''' </summary>
    Private ReadOnly JsonOptions As New JsonSerializerOptions() With {
        .WriteIndented = True,
        .PropertyNameCaseInsensitive = True
    }

    ' Login file in AppData (same directory as tracker-data)
    Private ReadOnly LoginFilePath As String = Path.Combine(GetAppDataFolder(), "login.dat")

    ' Recovery file
    Private ReadOnly RecoveryFilePath As String = Path.Combine(GetAppDataFolder(), "recovery.dat")

    Public Function GetAppDataFolder() As String
        ' Use AppData (LocalApplicationData) so it works everywhere, incl. under Program Files.
        Dim basePath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim folder As String = Path.Combine(basePath, "ShadowBanTracker")
        ' CreateDirectory does nothing if the folder exists, so every path helper can call this
        ' freely.
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Function GetDataPath() As String
        Return Path.Combine(GetAppDataFolder(), "tracker-data.json")
    End Function

    Public Function GetAvatarsFolder() As String
        Dim folder As String = Path.Combine(GetAppDataFolder(), "Avatars")
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Function GetAvatarPath(accountId As Guid) As String
        ' Base path used when constructing payloads / anything that only needs an identifier.
        ' The actual runtime file may have a different extension saved at creation time.
        Dim folder = GetAvatarsFolder()
        ' This path always ends in ".jpg". SaveAvatar may write a file with a different extension.
        Return Path.Combine(folder, accountId.ToString() & ".jpg")
    End Function

    ''' <summary>
    ''' Persists an avatar image to the Avatars folder for the given account.
    ''' Returns the final path used on disk.
    ''' </summary>
    Public Function SaveAvatar(accountId As Guid, sourceFilePath As String) As String
        Dim destPath = GetAvatarPath(accountId)

        ' Preserve the original extension when copying where possible.
        Dim ext = Path.GetExtension(sourceFilePath)
        ' A source without an extension keeps the ".jpg" path. For "me.png" the file becomes
        ' "<id>.png", and an earlier file with another extension stays on disk.
        If Not String.IsNullOrEmpty(ext) Then
            destPath = Path.Combine(GetAvatarsFolder(), accountId.ToString() & ext)
        End If

        Dim bytes = File.ReadAllBytes(sourceFilePath)
        ' Overwrites any existing file at the destination.
        File.WriteAllBytes(destPath, bytes)

        Return destPath
    End Function

    ''' <summary>
    ''' A missing file, invalid JSON, or a literal "null" all yield an empty TrackerData, so the
    ''' next Save replaces whatever was there. A file that can't be read (locked by another
    ''' process, say) throws, so its data is never taken for an empty set and saved over.
    ''' </summary>
    Public Function Load() As TrackerData
        Dim dataPath = GetDataPath()
        If Not File.Exists(dataPath) Then
            Return New TrackerData()
        End If

        Try
            Dim json = File.ReadAllText(dataPath)
            Dim data = JsonSerializer.Deserialize(Of TrackerData)(json, JsonOptions)
            Return If(data, New TrackerData())
        Catch ex As JsonException
            Return New TrackerData()
        End Try
    End Function

    Public Sub Save(data As TrackerData)
        Dim dataPath = GetDataPath()
        Dim json = JsonSerializer.Serialize(data, JsonOptions)
        File.WriteAllText(dataPath, json)
    End Sub

    ' === Simple login file (hash) ===

    Public Function HasStoredPassword() As Boolean
        ' Only existence is checked; an empty file still counts as a stored password.
        Return File.Exists(LoginFilePath)
    End Function

    Public Sub SetPassword(password As String)
        Dim hash As String = HashPassword(password)
        File.WriteAllText(LoginFilePath, hash)
    End Sub

    Public Function VerifyPassword(password As String) As Boolean
        If Not HasStoredPassword() Then
            Return False
        End If

        ' Trim ignores trailing whitespace or a newline in the file.
        Dim storedHash As String = File.ReadAllText(LoginFilePath).Trim()
        Dim matches As Boolean = MatchesStoredHash(storedHash, password)
        ' A file written before salting is rewritten salted once the password is known.
        If matches AndAlso Not storedHash.StartsWith(HashPrefix, StringComparison.Ordinal) Then SetPassword(password)
        Return matches
    End Function

    ' Recovery key
    Public Function GenerateRecoveryKey() As String
        ' 32 symbols without I, O, 0 or 1. Four blocks of four give a key like
        ' "ABCD-EF23-GH45-JK67", with 32^16 = 2^80 possibilities.
        Dim chars As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        Dim result(3) As String
        ' 256 is a multiple of 32, so a random byte Mod 32 picks every symbol equally often.
        Dim randomBytes(15) As Byte
        RandomNumberGenerator.Create().GetBytes(randomBytes)
        For block As Integer = 0 To 3
            Dim symbols(3) As Char
            For c As Integer = 0 To 3
                symbols(c) = chars(randomBytes(block * 4 + c) Mod chars.Length)
            Next
            result(block) = New String(symbols)
        Next
        Return String.Join("-", result)
    End Function

    Public Sub SetRecoveryKey(recoveryKey As String)
        ' Dashes are dropped and letters uppercased before hashing, so "abcd-ef23..." and
        ' "ABCDEF23..." verify alike. VerifyRecoveryKey must normalize the same way.
        Dim hash As String = HashPassword(recoveryKey.Replace("-", "").ToUpperInvariant())
        File.WriteAllText(RecoveryFilePath, hash)
    End Sub

    Public Function HasRecoveryKey() As Boolean
        Return File.Exists(RecoveryFilePath)
    End Function

    Public Function VerifyRecoveryKey(recoveryKey As String) As Boolean
        If Not HasRecoveryKey() Then Return False
        Dim storedHash As String = File.ReadAllText(RecoveryFilePath).Trim()
        Return MatchesStoredHash(storedHash, recoveryKey.Replace("-", "").ToUpperInvariant())
    End Function

    Private Const HashPrefix As String = "PBKDF2-SHA256$"
    Private Const HashIterations As Integer = 100000

    Private Function HashPassword(password As String) As String
        ' PBKDF2 (HMAC-SHA256) with a random 16-byte salt, stored as
        ' "PBKDF2-SHA256$<iterations>$<salt>$<hash>" with the salt and the 32-byte hash in Base64.
        Dim salt(15) As Byte
        RandomNumberGenerator.Create().GetBytes(salt)
        Return HashPassword(password, salt, HashIterations)
    End Function

    Private Function HashPassword(password As String, salt As Byte(), iterations As Integer) As String
        Using kdf As New Rfc2898DeriveBytes(password, salt, iterations, HashAlgorithmName.SHA256)
            Return HashPrefix & iterations & "$" & Convert.ToBase64String(salt) & "$" & Convert.ToBase64String(kdf.GetBytes(32))
        End Using
    End Function

    ''' <summary>
    ''' Hashes the input with the stored salt and iterations and compares ordinally. A file written
    ''' before salting holds the unsalted SHA-256 of the UTF-8 bytes as 64 uppercase hex characters.
    ''' </summary>
    Private Function MatchesStoredHash(storedHash As String, input As String) As Boolean
        Dim parts As String() = storedHash.Split("$"c)
        If storedHash.StartsWith(HashPrefix, StringComparison.Ordinal) AndAlso parts.Length = 4 Then
            Return String.Equals(storedHash, HashPassword(input, Convert.FromBase64String(parts(2)), Integer.Parse(parts(1))), StringComparison.Ordinal)
        End If
        Return String.Equals(storedHash, CryptoHash.Sha256Hex(input).ToUpperInvariant(), StringComparison.Ordinal)
    End Function

End Module
