Imports System.IO
Imports System.Xml
Imports jallaLia.Activator
Imports jallaLia.Contracts
Imports Xunit

Public Class jallaLiaActivatorTests

    ''' <summary>
    ''' Friend and Shared so the client and dongle test classes reuse it; returns the root element
    ''' of a file from the activation samples.
    ''' </summary>
    Friend Shared Function Sample(ByVal name As String) As XmlElement
        Dim doc As New XmlDocument
        doc.Load(SamplePath("activation", name))
        Return doc.DocumentElement
    End Function

    ''' <summary>
    ''' Shared by all facts in this class; the hashes and IDs below are all computed through it with
    ''' the key Tests.
    ''' </summary>
    Private Shared ReadOnly Crypt As New ActivationCrypt("Tests")

    <Fact>
    Public Sub ProductReadsItsPartsAndVersion9Extras()
        Dim product As New Product(Sample("product9.xml"))
        Assert.Equal(9, product.MainVersion())
        Assert.Equal({"Core", "Reports", "Scanner"}, product.Modules.Select(Function(m) m.Name))
        Assert.Equal(13, product.ModulesValue)
        Assert.Equal({IActivator.EActivationType.atHardware, IActivator.EActivationType.atDongle}, product.ActivationTypes.Select(Function(t) t.Value).ToArray())
        Assert.True(product.ValidationKeys(0).ForHash)
        Assert.Equal(IActivator.EVersion.V9, product.Clients(0).Version)
        Assert.Equal("PC-4711", product.Clients(0).ProductCode)
        ' IconIndex, Price, Bundles and Update are the version 9 extras; the next test shows their
        ' defaults for a version 8 product.
        Assert.Equal(3, product.IconIndex)
        Assert.Equal(199.5, product.Price)
        Dim bundle As IBundle = Assert.Single(product.Bundles)
        Assert.Equal("Starter", bundle.Name)
        Assert.Equal(249.0, bundle.Price)
        Assert.Equal("P-200", Assert.Single(bundle.AddOns).ProductIdent)
        Assert.Equal("UPD-9", product.Update.UpdateIdent)
        Assert.Equal(10.0, product.Update.Discount)
    End Sub

    <Fact>
    Public Sub Version8ProductsHaveNoVersion9Extras()
        Dim product As New Product(Sample("product8.xml"))
        Assert.Empty(product.Bundles)
        Assert.Equal(String.Empty, product.Update.UpdateIdent)
        ' Without version 9 data IconIndex falls back to -1 and Price to 0, while the text members
        ' become empty strings.
        Assert.Equal(-1, product.IconIndex)
        Assert.Equal(0.0, product.Price)
        Assert.Equal(String.Empty, product.Picture)
        Dim bad As XmlElement = Sample("product8.xml")
        bad.SetAttribute("version", "x.1")
        ' The version attribute is converted in the constructor, so x.1 fails at once with
        ' InvalidCastException.
        Assert.Throws(Of InvalidCastException)(Function() New Product(bad))
    End Sub

    <Fact>
    Public Sub InstallationHashesAndActivationsReadBack()
        Dim installation As New Installation(IActivator.EVersion.V9, Sample("installation.xml"))
        Assert.Equal("PC-0815", installation.ProductCode)
        ' InstallID is the integer hash of the install ident INST-2, written as decimal text.
        Assert.Equal(Crypt.GetIntHash("INST-2").ToString(), installation.InstallID(Crypt))
        ' For this sample the hardware group hashes the same as the whole key set, and the user
        ' group does not.
        Assert.Equal(installation.KeysHash(Crypt), installation.GroupHash(Crypt, IValidationKey.EKeyType.ktHardware))
        Assert.NotEqual(installation.KeysHash(Crypt), installation.GroupHash(Crypt, IValidationKey.EKeyType.ktUser))

        Dim read As IActivation = Assert.Single(installation.Activations)
        Assert.Equal(IActivator.EActivationType.atDongle, read.ActivationType)
        Assert.Equal(IActivator.EInfoType.itCount, read.InfoType)
        Assert.True(read.IsDemo)

        ' Adding the activation read back writes a second copy into Data; reloading Data shows the
        ' copy keeps GUID, codes, info 30, type, demo flag and modules, with Deactivated false.
        installation.AddActivation(read)
        Dim doc As New XmlDocument
        doc.LoadXml(installation.Data)
        Dim again As New Installation(IActivator.EVersion.V9, doc.DocumentElement)
        Assert.Equal(2, again.Activations.Count)
        Dim added As IActivation = again.Activations(1)
        Assert.Equal({read.GUID, read.ProductCode, read.ActivationCode, "30"}, {added.GUID, added.ProductCode, added.ActivationCode, CStr(added.Info)})
        Assert.Equal(read.ActivationType, added.ActivationType)
        Assert.True(added.IsDemo)
        Assert.False(added.Deactivated)
        Assert.Equal(read.ModulesValue, added.ModulesValue)

        installation.RemoveAllActivations()
        ' An emptied list is written as an open and close tag pair, and a new activation goes
        ' straight inside it.
        Assert.Contains("<activations></activations>", installation.Data)
        installation.AddActivation(read)
        Assert.Contains("<activations><activation guid=", installation.Data)
    End Sub

    <Fact>
    Public Sub RemoveActivationRemovesOnlyThatActivation()
        Dim xml As XmlElement = Sample("installation.xml")
        Dim second As XmlElement = xml.SelectSingleNode("activations/activation").CloneNode(True)
        second.SetAttribute("guid", "FFEEDDCCBBAA99887766554433221100")
        xml.SelectSingleNode("activations").AppendChild(second)
        Dim installation As New Installation(IActivator.EVersion.V9, xml)
        Dim first As IActivation = installation.Activations(0)

        ' Removal goes by GUID, so the clone with its own GUID stays.
        installation.RemoveActivation(first)
        Assert.DoesNotContain(first.GUID, installation.Data)
        Assert.Contains("<activation guid=""FFEEDDCCBBAA99887766554433221100""", installation.Data)

        ' Its GUID is gone from the XML now, so removing it again is removing an unknown GUID.
        Dim before As String = installation.Data
        installation.RemoveActivation(first)
        Assert.Equal(before, installation.Data)
    End Sub

    <Theory>
    <InlineData(IActivator.ETransferFormat.tfHex)>
    <InlineData(IActivator.ETransferFormat.tfUTF8)>
    <InlineData(IActivator.ETransferFormat.tfUncoded)>
    Public Sub CodecV9RoundTripsEachFormat(ByVal format As IActivator.ETransferFormat)
        Dim product As New Product(Sample("product9.xml"))
        Dim codec As New CodecV9("secret")
        Dim objectType As IActivator.EObjectType
        ' Decode reports the object type through its ByRef argument, so the type given to Encode
        ' must come back along with identical XML.
        Dim decoded As XmlElement = codec.Decode(codec.Encode(IActivator.EObjectType.otInstallation, product.XmlProduct, format), format, objectType)
        Assert.Equal(IActivator.EObjectType.otInstallation, objectType)
        Assert.Equal(product.XmlProduct.OuterXml, decoded.OuterXml)
    End Sub

    <Fact>
    Public Sub CodecV9HexBufferAndWrongKeys()
        Dim product As New Product(Sample("product9.xml"))
        ' ToHexBuffer encodes the product with the given codec; decoding with the same key returns
        ' product.data and the object type otProduct.
        Dim hex As String = product.ToHexBuffer(New CodecV9("secret"))
        Dim objectType As IActivator.EObjectType
        Assert.Equal(product.data, New CodecV9("secret").Decode(hex, IActivator.ETransferFormat.tfHex, objectType).OuterXml)
        Assert.Equal(IActivator.EObjectType.otProduct, objectType)
        ' A codec with another key fails with a CryptographicException or a subclass of it, hence
        ' ThrowsAny.
        Assert.ThrowsAny(Of System.Security.Cryptography.CryptographicException)(Function() New CodecV9("other").Decode(hex, IActivator.ETransferFormat.tfHex, objectType))
        ' With an empty key EncryptString gives back an empty string.
        Assert.Equal(String.Empty, New CodecV9(String.Empty).EncryptString("text"))
    End Sub

    ' CodecV8 sends its buffers through the CryptoAPI with Declare'd strings; Mono marshals them as
    ' UTF-8, so only text survives the way (see README, stubs/Native).
    <Fact>
    Public Sub CodecV8EncryptsTextThroughTheCryptoApi()
        Dim codec As New CodecV8("secret")
        Dim cipher As String = codec.EncryptString("Hello activation 123")
        Assert.NotEqual("Hello activation 123", cipher)
        ' Hello activation 123 has 5 + 1 + 10 + 1 + 3 = 20 characters, so the cipher keeps the
        ' plain text's length.
        Assert.Equal(20, cipher.Length)
        Assert.Equal("Hello activation 123", codec.DecryptString(cipher))
        Assert.NotEqual("Hello activation 123", New CodecV8("other").DecryptString(cipher))
    End Sub

    <Fact>
    Public Sub CryptConversionsAndHashes()
        ' String2Hex writes each character as two hex digits: H is 48, i is 69 and ! is 21.
        Assert.Equal("486921", Crypt.String2Hex("Hi!"))
        Assert.Equal("Hi!", Crypt.Hex2String("486921"))
        Assert.Equal("21I3V9", Crypt.NumToAlpha(123456789, 36))
        Assert.Equal(123456789L, Crypt.AlphaToNum("21I3V9", 36))
        ' In base 62 the letter z is the last digit, 61.
        Assert.Equal(61L, Crypt.AlphaToNum("z", 62))
        ' An invalid digit makes AlphaToNum return -1, and a base above 62 makes NumToAlpha return
        ' an empty string.
        Assert.Equal(-1L, Crypt.AlphaToNum("1-", 10))
        Assert.Equal(String.Empty, Crypt.NumToAlpha(5, 63))
        Assert.Equal(Crypt.GetHash("abc"), Crypt.GetHash("abc"))
        Assert.NotEqual(Crypt.GetHash("abc"), Crypt.GetHash("abd"))
        Assert.Equal(32, Crypt.NewGuid().Length)
        Assert.Matches("^[0-9A-F]{32}$", Crypt.NewGuid())
    End Sub

    <Fact>
    Public Sub Crc32WithAndWithoutAContainedCrc()
        ' 0xCBF43926 is the standard CRC-32 check value for the text 123456789.
        Assert.Equal(&HCBF43926, Crypt.CRC32("123456789".ToCharArray()))
        ' A 7-bit text whose CRC bytes are 7-bit too, so each byte stands as one character.
        Dim data As String = Enumerable.Range(0, 1000).Select(Function(i) "data" & i).First(Function(s) BitConverter.GetBytes(Crypt.CRC32(s.ToCharArray())).All(Function(b) b < 128))
        Dim crc As Byte() = BitConverter.GetBytes(Crypt.CRC32(data.ToCharArray()))
        ' On a little-endian machine crc(3) is the high byte, so the CRC is appended high byte
        ' first.
        Dim withCrc As String = data & Chr(crc(3)) & Chr(crc(2)) & Chr(crc(1)) & Chr(crc(0))
        ' With the second argument True, CRC32 checks the trailing four characters: -1 when they
        ' match the CRC of the rest, 0 when another character follows them, and 0 for plain abc.
        Assert.Equal(-1, Crypt.CRC32(withCrc.ToCharArray(), True))
        Assert.Equal(0, Crypt.CRC32((withCrc & "x").ToCharArray(), True))
        Assert.Equal(0, Crypt.CRC32("abc".ToCharArray(), True))
    End Sub

    <Fact>
    Public Sub ActivationKeyIsRefusedAndMalformedKeysRaise()
        ' A well-formed 16-digit key gives back 16 spaces; a key of the wrong length raises with
        ' the message below, and a non-hex digit raises too.
        Assert.Equal(Space(16), Crypt.ActivationKey("0123456789ABCDEF"))
        Assert.Equal("The key must hold 16 hexadecimal digits.", Assert.ThrowsAny(Of Exception)(Function() Crypt.ActivationKey("0123")).Message)
        Assert.ThrowsAny(Of Exception)(Function() Crypt.ActivationKey("0123456789ABCDEZ"))
    End Sub

    <Fact>
    Public Sub ActivationDataSerializesAndSetsModules()
        Dim product As New Product(Sample("product9.xml"))
        Dim activation As IActivation = product.Clients(0).Activations(0)
        Assert.Equal(5, activation.ModulesValue)
        ' Serialize writes name*@*value pairs, each ended by ^^.
        Assert.StartsWith("activationType*@*1^^infoType*@*1^^info*@*2027-06-30^^isdemo*@*False^^deactivated*@*False^^lcncnmbr*@*^^prcode*@*PC-4711^^actcode*@*AC-0001^^", activation.Serialize())
        ' Value 9 selects Core and Scanner out of the product's three modules.
        activation.SetModulesValue(product, 9)
        Assert.Equal(9, activation.ModulesValue)
        Assert.Equal({"Core", "Scanner"}, activation.Modules.Select(Function(m) m.Name))
        activation.SetModulesValue(product, 0)
        ' After setting 0 the whole text is pinned, and it ends with a second actcode entry
        ' holding a 32-digit hex value.
        Assert.Equal("activationType*@*1^^infoType*@*1^^info*@*2027-06-30^^isdemo*@*False^^deactivated*@*False^^lcncnmbr*@*^^prcode*@*PC-4711^^actcode*@*AC-0001^^actcode*@*6F9619FF8B86D011B42D00C04FC964FF^^", activation.Serialize())
    End Sub

End Class
