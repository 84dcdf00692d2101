' Builds and checks short-lived license keys, and supplies string and hashing helpers used by
' TimeChecker. GenerateDateBasedKey scrambles a date and a checksum by inserting random digits
' with Interpolate, swapping two digits and tripling the date value, then encodes both numbers
' through keyHasher. ValidateKey and ValidateReactivationKey undo each step in reverse with
' RemoveInterpolation, then reject keys outside the age window or checksum range. Generator and
' validators must agree on the insertion indices {0, 3, 5}, the ddyyyyMM format and the
' round-to-7-plus-25 checksum formula.
Imports System.Globalization
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Module Helpers

    Private Const seperator As Char = "-"c

    ''' <summary>
    ''' Key generation and both validators share this one instance, so a generated key decodes
    ''' through the same object; its members are bound at run time because the field is typed
    ''' Object.
    ''' </summary>
    Private keyHasher As Object = New HashIt("<HASH_SALT_PLACEHOLDER>")

    Public Function Clean(str As String, invalid As Char()) As String
        ' Keeps the original order and every occurrence of each allowed character; an empty
        ' invalid array returns a copy of str.
        Return New String((From c As Char In str Where Not invalid.Contains(c) Select c).ToArray)
    End Function

    Public Function ComputeHash(hashName As HashAlgorithmName, data As Byte()) As Byte()
        ' The algorithm is looked up by name on each call and disposed by Using once the digest is
        ' returned.
        Using hash = HashAlgorithm.Create(hashName.Name)
            Return hash.ComputeHash(data)
        End Using
    End Function
    ''' <summary>
    ''' Each byte is written without zero padding, so 0x0A becomes "a" and the output length varies.
    ''' A dash is added once the running length, earlier dashes included, is within two of the next
    ''' target, after which the target index wraps. For example, with targets 8, 13, 18 and 23,
    ''' bytes giving lengths 2, 4 and 6 put the first dash after six characters. With no targets,
    ''' the hex digits are simply concatenated.
    ''' </summary>
    Public Function ToOneWayHex(bytes As Byte(), ParamArray dashes As Integer()) As String
        Dim buffer As New StringBuilder
        Dim hy = 0
        For Each bm In bytes
            buffer.Append(Convert.ToString(bm, 16))
            If dashes.Length > 0 AndAlso Math.Abs(buffer.Length - dashes(hy)) <= 2 Then
                buffer.Append("-")
                hy += 1
                If hy >= dashes.Length Then hy = 0
            End If
        Next
        Return buffer.ToString
    End Function

    Public Function GenerateDateBasedKey(dateRef As Date, checksumMinValue As Integer, checksumMaxValue As Integer) As String
        Dim temp As String
        Dim tempLong As Long

        ' ddyyyyMM gives eight digits d0..d7, and random digits a, b and c go in at 5, 3 and 0,
        ' producing c d0 d1 d2 b d3 d4 a d5 d6 d7.
        temp = Interpolate(dateRef.ToString("ddyyyyMM"), {0, 3, 5})
        Dim specialNumber = temp.Chars(2)
        ' Swaps characters 1 and 2, giving c d1 d0 d2 b…. The leading random digit is never 0, so
        ' the Int64 conversion loses no digit. The validators repeat the same swap, which restores
        ' the order, and then divide by 3.
        tempLong = Convert.ToInt64(temp.Remove(2, 1).Insert(1, specialNumber)) * 3
        Dim checksumString As String
        ' Rounds the random value to the nearest multiple of 7 and adds 25, so 140000 becomes
        ' 140025; the validators accept only values whose difference from 25 divides by 7.
        Dim checksum = Convert.ToInt32(Math.Round((GetRandom(checksumMinValue, checksumMaxValue) / 7)) * 7 + 25)
        checksumString = checksum.ToString
        Dim insertions As Integer()
        ' A checksum of three or fewer digits gets a single insert at index 0, giving at most four
        ' digits, which is why the validators treat length 4 as {0}. Six digits get {0, 3, 5}.
        If checksumString.Length <= 3 Then
            ReDim insertions(0)
        Else
            insertions = {0, Math.Floor(checksumString.Length / 2), checksumString.Length - 1}
        End If
        Dim checksumLong As Long = Convert.ToInt64(Interpolate(checksumString, insertions))

        Return keyHasher.EncodeString(tempLong) + seperator + keyHasher.EncodeString(checksumLong)
    End Function

    ''' <summary>
    ''' Inserts one random digit from 1 to 9 at each index, working from last to first so earlier
    ''' indices still point into the untouched part. Indices at or past the current length are
    ''' skipped, and null or empty input is returned as is.
    ''' </summary>
    Public Function Interpolate(input As String, indeces As Integer()) As String
        If String.IsNullOrEmpty(input) Then
            Return input
        End If
        For i As Integer = indeces.Length - 1 To 0 Step -1
            If indeces(i) < input.Length Then
                input = input.Insert(indeces(i), GetRandom(1, 10))
            End If
        Next
        Return input
    End Function

    Public Function GetRandom(Min As Integer, Max As Integer) As Integer
        ' Static local, so one generator is created on first use and reused by every later call;
        ' Next excludes Max.
        Static Generator As New System.Random

        Dim num As Integer = Generator.Next(Min, Max)

        Return num
    End Function
    ''' <summary>
    ''' Removes one character per index in ascending order, each from the already shortened string,
    ''' which undoes Interpolate. For {0, 3, 5} on c d0 d1 d2 b d3 d4 a…, this removes c, then b,
    ''' then a. An empty index list returns the input unchanged.
    ''' </summary>
    Public Function RemoveInterpolation(input As String, indeces As Integer()) As String
        If String.IsNullOrEmpty(input) Or indeces.Length = 0 Then
            Return input
        End If
        For i As Integer = 0 To indeces.Length - 1
            If indeces(i) < input.Length Then
                input = input.Remove(indeces(i), 1)
            End If
        Next
        Return input
    End Function


    ''' <summary>
    ''' Returns True only on success; every rejection throws SecurityException rather than returning
    ''' False, and a non-numeric checksum surfaces as a conversion exception.
    ''' </summary>
    Public Function ValidateKey(key As String, checksumMinValue As Integer, checksumMaxValue As Integer) As Boolean
        If Not key.Contains(seperator) Then Throw New SecurityException

        ' Division by 3L yields a Double that is rounded back into Long, reversing the tripling
        ' done at generation.
        Dim encodedDate As Long = keyHasher.DecodeString(key.Substring(0, key.IndexOf(seperator)))(0) / 3L
        Dim specialNumber As Char = encodedDate.ToString.Chars(2)
        Dim dateRef As Date
        If Date.TryParseExact(RemoveInterpolation(encodedDate.ToString.Remove(2, 1).Insert(1, specialNumber.ToString), {0, 3, 5}), "ddyyyyMM", CultureInfo.InvariantCulture, DateTimeStyles.None, dateRef) Then
            Dim diffDays As Double = Date.Now.Subtract(dateRef).TotalDays
            ' Accepts a key dated at most one day ahead of the local clock and at most eight days
            ' old.
            If diffDays >= -1 And diffDays <= 8 Then

                Dim sumString As String = keyHasher.DecodeString(key.Substring(key.IndexOf(seperator) + 1))(0).ToString
                If sumString = "0" Then
                    Throw New SecurityException
                Else
                    ' A four-digit sum came from a short checksum with one leading insert; any
                    ' other length is assumed to carry the {0, 3, 5} inserts.
                    Dim indeces As Integer() = IIf(sumString.Length = 4, {0}, {0, 3, 5})
                    sumString = RemoveInterpolation(sumString, indeces)
                    Dim sumLong As Long = Convert.ToInt64(sumString)
                    ' Bounds use the same formula as generation; with TimeChecker's limits of
                    ' 115000 and 175000 they are 115028 and 175025.
                    If sumLong >= Math.Round((checksumMinValue / 7)) * 7 + 25 AndAlso sumLong <= Math.Round((checksumMaxValue / 7)) * 7 + 25 AndAlso (sumLong - 25) Mod 7 = 0 Then
                        Return True
                    Else
                        Throw New SecurityException
                    End If
                End If
            Else
                Throw New SecurityException
            End If
        Else
            Throw New SecurityException
        End If
    End Function

    ''' <summary>
    ''' Same checks as ValidateKey, but the key has exactly three dash-separated parts: a leading
    ''' value returned unchanged on success, the encoded date and the encoded checksum. The date may
    ''' be at most three days old.
    ''' </summary>
    Public Function ValidateReactivationKey(key As String, checksumMinValue As Integer, checksumMaxValue As Integer) As String
        If Not key.Contains(seperator) Then Throw New SecurityException

        Dim ks As Array = key.Split(seperator)
        If ks.Length <> 3 Then Throw New SecurityException


        Dim encodedDate As Long = keyHasher.DecodeString(ks(1))(0) / 3L
        Dim specialNumber As Char = encodedDate.ToString.Chars(2)
        Dim dateRef As Date
        If Date.TryParseExact(RemoveInterpolation(encodedDate.ToString.Remove(2, 1).Insert(1, specialNumber.ToString), {0, 3, 5}), "ddyyyyMM", CultureInfo.InvariantCulture, DateTimeStyles.None, dateRef) Then
            Dim diffDays As Double = Date.Now.Subtract(dateRef).TotalDays
            If diffDays >= -1 And diffDays <= 3 Then

                Dim sumString As String = keyHasher.DecodeString(ks(2))(0).ToString
                If sumString = "0" Then
                    Throw New SecurityException
                Else
                    Dim indeces As Integer() = IIf(sumString.Length = 4, {0}, {0, 3, 5})
                    sumString = RemoveInterpolation(sumString, indeces)
                    Dim sumLong As Long = Convert.ToInt64(sumString)
                    If sumLong >= Math.Round((checksumMinValue / 7)) * 7 + 25 AndAlso sumLong <= Math.Round((checksumMaxValue / 7)) * 7 + 25 AndAlso (sumLong - 25) Mod 7 = 0 Then
                        Return ks(0)
                    Else
                        Throw New SecurityException
                    End If
                End If
            Else
                Throw New SecurityException
            End If
        Else
            Throw New SecurityException
        End If
    End Function
End Module
