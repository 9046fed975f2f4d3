Imports System.Security.Cryptography
Imports System.Text
Imports renroRio
Imports Xunit

''' <summary>
''' The parsing and cipher rules of myClasses that the open, list, resend and dialog paths rest on.
''' </summary>
Public Class MyClassesTests

    <Fact>
    Public Sub Trailer_and_resend_reply_are_split_into_pairs()
        ' A protected file's trailer: ASCII pairs padded with NULs to ChunkSize, as
        ' listPaidProducts and OpenPaidVideo read it.
        Dim trailer = "zaldenix_item_ID:42;zaldenix_product:p7;".PadRight(myClasses.ChunkSize, ChrW(0))
        Dim pairs = myClasses.Split_me2(trailer, ";"c, ":"c)
        Assert.Equal("42", pairs("zaldenix_item_ID"))
        Assert.Equal("p7", pairs("zaldenix_product"))

        ' The resend-verification reply splits each pair at its first ':' only.
        Dim reply = myClasses.Split_me2("code:200,errormsg:Sent at 10:30", ",", ":")
        Assert.Equal("200", reply("code"))
        Assert.Equal("Sent at 10:30", reply("errormsg"))
    End Sub

    <Fact>
    Public Sub Json_keeps_nested_objects_as_dictionaries_and_arrays_as_arrays()
        Dim d = myClasses.jsonToDictionary("{""code"":200,""data"":{""levelEdu"":""L"",""eduData"":[{""eduName"":""E"",""subData"":[{""subName"":""S""}]}]},""lecs"":[]}")
        Assert.Equal("200", d("code").ToString())
        Dim tree = CType(d("data"), Dictionary(Of String, Object))
        Dim eduArray As Array = tree("eduData")
        Dim eduItem = CType(eduArray.GetValue(0), Dictionary(Of String, Object))
        Dim subArray As Array = eduItem("subData")
        Assert.Equal("S", CType(subArray.GetValue(0), Dictionary(Of String, Object))("subName"))
        Assert.Equal(0, CType(d("lecs"), Array).Length)
    End Sub

    <Fact>
    Public Sub Cipher_round_trips_and_refuses_a_foreign_key()
        ' A product key as MainWindow.Player reads it: 16 IV characters then 32 key characters.
        Dim productKey = "0123456789abcdef" & "0123456789abcdef0123456789abcdef"
        Dim decrypted = myClasses.get_decrypted(myClasses.get_encrypted(productKey))
        Assert.Equal(productKey, decrypted)
        Using aes As Aes = Aes.Create()
            aes.Key = myClasses.CreateKey(decrypted.Substring(16, 32))
            aes.IV = myClasses.CreateIV(decrypted.Substring(0, 16))
            Dim plain = Encoding.UTF8.GetBytes(productKey)
            Dim foreign = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
            Assert.ThrowsAny(Of CryptographicException)(Sub() myClasses.get_decrypted(foreign))
        End Using
    End Sub
End Class
