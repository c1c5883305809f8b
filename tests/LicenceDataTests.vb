''' <summary>
''' Checks that a LicenceData record survives both the encrypted line and the plain field array,
''' that Copy keeps the target's licence numbers, and that bad or missing fields fall back to
''' defaults. FullRecord builds the populated sample, and PlainFields splits its concatenated form
''' back into the array that the String() constructor reads.
''' </summary>
Public Class LicenceDataTests

    Private Shared Function FullRecord() As LicenceData
        Dim Record As New LicenceData("Jeanne Dupré", "AB12-CD34", "2", "31/12/26", "Dec 31,2026", "1", "1", "12", "HW-1", New List(Of String) From {"HW-0"})
        Record.Email = "jeanne@example.org"
        Record.ShortID = "S1"
        Record.DateModifHID.Add("01/02/26")
        Record.EzrfVersion = "3.10.260601"
        Record.Language = "FR"
        Record.CompUserName.Add("jdupre")
        Record.ComputerName.Add("PC-1")
        Record.ComputerInfo.Add("Windows 10 (Desktop)")
        Record.Param101 = "p1"
        Record.Param105 = "p5"
        Return Record
    End Function

    Private Shared Function PlainFields(ByVal Record As LicenceData) As String()
        ' The pipes are escaped because an unescaped | is regex alternation.
        Return Text.RegularExpressions.Regex.Split(Record.GetConcatenateLicenceData(), "\|\|")
    End Function

    <Fact>
    Public Sub EncodedLine_ReadsBackIntoAnEqualRecord()
        Dim Record As LicenceData = FullRecord()

        Dim Read As New LicenceData(Record.GetEncodateLicenceData())

        Assert.Equal(Record.GetConcatenateLicenceData(), Read.GetConcatenateLicenceData())
        Assert.Equal("jeanne@example.org", Read.Email)
        Assert.Equal("AB12-CD34", Read.NoLicenceKey)
    End Sub

    <Fact>
    Public Sub PlainLine_ReadsBackIntoAnEqualRecord()
        Dim Record As LicenceData = FullRecord()

        Dim Read As New LicenceData(PlainFields(Record))

        Assert.Equal(Record.GetConcatenateLicenceData(), Read.GetConcatenateLicenceData())
        Assert.Equal("AB12-CD34", Read.NoLicenceKey)
    End Sub

    <Fact>
    Public Sub Copy_TakesAllButTheLicenceNumbersAndSharesTheLists()
        Dim Source As LicenceData = FullRecord()
        Dim Target As New LicenceData("ZZ99", "Other")

        Target.Copy(Source)

        Assert.Equal("ZZ99", Target.NoLicence)
        Assert.Equal("ZZ99", Target.NoLicenceKey)
        Assert.Equal(Source.Email, Target.Email)
        ' Copy left NoLicence unchanged, so it is aligned by hand before the rest of the record is
        ' compared.
        Target.NoLicence = Source.NoLicence
        Assert.Equal(Source.GetConcatenateLicenceData(), Target.GetConcatenateLicenceData())
        Assert.Same(Source.RejectHID, Target.RejectHID)
    End Sub

    <Fact>
    Public Sub PlainLine_MissingTrailingFieldsKeepDefaultsAndBadNumbersFallBack()
        Dim Fields As String() = PlainFields(FullRecord())
        Fields(2) = "admin"
        Fields(5) = "x"
        Fields(7) = ""

        ' Thirteen fields still reach the version, which keeps its value, while later fields keep
        ' their defaults; the three overwritten fields fall back to 3, 0 and 0.
        Dim Truncated As New LicenceData(Fields.Take(13).ToArray())

        Assert.Equal(3, Truncated.UserPrivilège)
        Assert.Equal(0, Truncated.MultiScène)
        Assert.Equal(0, Truncated.NbFréq)
        Assert.Equal("3.10.260601", Truncated.EzrfVersion)
        Assert.Equal("", Truncated.Language)
        Assert.Empty(Truncated.CompUserName)
        Assert.Equal("", Truncated.Param101)
        ' Nine fields are too few, and the constructor indexes past the array.
        Assert.Throws(Of IndexOutOfRangeException)(Function() New LicenceData(Fields.Take(9).ToArray()))
    End Sub

    <Fact>
    Public Sub EncodedLine_BadNumbersFallBackAndEmptyListsStayEmpty()
        Dim Record As New LicenceData("AB12", "Name")
        ' The encoded line is decrypted with the shared key, two numeric fields are corrupted, and
        ' the line is re-encrypted so that the encoded constructor parses them.
        Dim Fields As String() = Text.RegularExpressions.Regex.Split(General.AES_UTF8_Decrypt(Record.GetEncodateLicenceData(), General.Key_EZ), "\|\|")
        Fields(3) = "x"
        Fields(6) = "y"

        Dim Read As New LicenceData(General.AES_UTF8_Encrypt(String.Join("||", Fields), General.Key_EZ))

        Assert.Equal(3, Read.UserPrivilège)
        Assert.Equal(0, Read.MultiScène)
        ' These lists were empty in the source record and stay empty after the round trip.
        Assert.Empty(Read.RejectHID)
        Assert.Empty(Read.DateModifHID)
        Assert.Empty(Read.ComputerInfo)
    End Sub

End Class
