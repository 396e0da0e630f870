''' <summary>
''' Drives the licensing handlers over HTTP through the Phone helpers and checks their JSON answers.
''' Most tests first get a key from license_register_dalmetro, read the customer number and key from
''' the decoded APR lines, and then call another handler with them. Each test uses fresh phones from
''' NewPhone, so keys and trials left in the server's data by earlier runs do not interfere. What a
''' phone holds is checked afterwards through license_dalmetro_get_status.
''' </summary>
Public Class LicensingTests

    <Fact>
    Public Sub LiteGivesDemoRecordOfTheScheme()
        Dim answer = Ask("license.reset.lite", "schemeGUID=" & BrandScheme & "&SessionID=s1")
        Assert.Equal("COPY_PASTE_LICENSE_1_2_GEN_SUCCESS", answer("ResponseStatusString"))
        ' Apr decodes the LicenseKey field, which carries base64 path=value lines; the brand
        ' scheme lists 151 and 152 as alternative brands, and 151 is used again further down.
        Assert.Equal("151;152", Apr(answer)("\CompilerValue\License\Wizard\AlternativeBrandIDs"))
        Assert.Contains("SessionID=""s1""", answer("SoftphoneAPI"))

        answer = Ask("license.reset.lite", "schemeGUID=unknown")
        Assert.Equal(0, answer("ResponseStatus"))
        Assert.NotEmpty(answer("Error"))
        Assert.Null(answer("LicenseKey"))
    End Sub

    <Fact>
    Public Sub TrialOnlyOncePerPhone()
        Dim phone = NewPhone(PlainScheme)
        Dim lines = Apr(Ask("license.activate.new.trial", phone))
        Assert.StartsWith("TRIAL_", lines("\License\CustomerNumber"))
        ' The one-minute margin covers the time between the server computing the expiration and
        ' this check.
        Assert.True(Date.Parse(lines("\License\Expiration")) > Now.AddDays(7).AddMinutes(-1))

        ' The same query is sent again, so the LicID repeats; a phone gets only one trial.
        Dim again = Ask("license.activate.new.trial", phone)
        Assert.Equal(2281, again("ResponseStatus"))
        Assert.Null(again("LicenseKey"))
    End Sub

    <Fact>
    Public Sub DalmetroKeyStaysWithPhone()
        Dim phone = NewPhone(PlainScheme)
        Dim key = Apr(Ask("license_register_dalmetro", phone))("\License\LicenseKey")
        Assert.Equal(20, key.Length)
        ' Registering the same phone again returns its existing key instead of issuing a new one.
        Assert.Equal(key, Apr(Ask("license_register_dalmetro", phone))("\License\LicenseKey"))
    End Sub

    <Fact>
    Public Sub StatusOfKeyOnPhones()
        Dim phone = NewPhone(PlainScheme)
        Dim key = Apr(Ask("license_register_dalmetro", phone))("\License\LicenseKey")
        Assert.Equal("LICENSE_ACTIVE", Ask("license_dalmetro_get_status", phone & "&LicenseKey=" & key)("ResponseStatusString"))
        Assert.Equal("NO_ACTIVE_LICENSE_ON_THIS_PHONE", Ask("license_dalmetro_get_status", NewPhone(PlainScheme) & "&LicenseKey=" & key)("ResponseStatusString"))
        Assert.Equal("LICENSE_NOT_FOUND", Ask("license_dalmetro_get_status", phone & "&LicenseKey=NOSUCHKEY")("ResponseStatusString"))
    End Sub

    <Theory>
    <InlineData("license_generate_demo")>
    <InlineData("license_unregister_phone")>
    Public Sub DemoTakesPhoneOffKey(handler As String)
        Dim phone = NewPhone(PlainScheme)
        Dim lines = Apr(Ask("license_register_dalmetro", phone))
        ' Both handlers get the phone's own customer number and key; afterwards they still return
        ' that key, but the phone no longer counts as active on it.
        Dim answer = Ask(handler, phone & Data(lines("\License\CustomerNumber"), lines("\License\LicenseKey")))
        Assert.Equal("DEMOPHONE_REGISTERED_SUCCESS", answer("ResponseStatusString"))
        Assert.Equal(lines("\License\LicenseKey"), Apr(answer)("\License\LicenseKey"))
        Assert.Equal("NO_ACTIVE_LICENSE_ON_THIS_PHONE", Ask("license_dalmetro_get_status", phone & "&LicenseKey=" & lines("\License\LicenseKey"))("ResponseStatusString"))
    End Sub

    <Fact>
    Public Sub RegisterKeyWithCustomerNumber()
        Dim phone = NewPhone(PlainScheme)
        Dim lines = Apr(Ask("license_register_dalmetro", phone))
        Dim key = lines("\License\LicenseKey")
        ' Unregistering first frees the phone, so the next call is a first activation; the
        ' customer number may be empty here.
        Ask("license_unregister_phone", phone & Data("", key))
        ' The server accepts formatted input: a 20-character key ABCDEFGHIJKLMNOPQRST becomes
        ' ABCDE-FGHIJ-KLMNOPQRST, because inserting at 10 before 5 keeps the first position
        ' unshifted, and the customer number gets a 7107- prefix.
        Dim answer = Ask("license_register_phone", phone & Data("7107-" & lines("\License\CustomerNumber"), key.Insert(10, "-").Insert(5, "-")))
        Assert.Equal("COPY_PASTE_LICENSE_1_2_GEN_SUCCESS", answer("ResponseStatusString"))
        Assert.Equal("FirstActivation", Apr(answer)("\License\Reason"))
        Assert.Equal("LICENSE_ACTIVE", Ask("license_dalmetro_get_status", phone & "&LicenseKey=" & key)("ResponseStatusString"))
    End Sub

    <Fact>
    Public Sub RegisterAlternativeBrandOnMovedPhone()
        Dim lines = Apr(Ask("license_register_dalmetro", NewPhone(BrandScheme) & "&BrandID=151"))
        ' LicID_Left names the first phone's LicID, so this new phone acts as that phone moved,
        ' using the key issued for brand 151.
        Dim moved = NewPhone(BrandScheme) & "&LicID_Left=" & lines("\License\LicID")
        Dim answer = Ask("license_register_phone", moved & Data(lines("\License\CustomerNumber"), lines("\License\LicenseKey")))
        Assert.Equal("COPY_PASTE_LICENSE_1_2_GEN_SUCCESS", answer("ResponseStatusString"))
    End Sub

    <Fact>
    Public Sub RegisterRefusals()
        Dim phone = NewPhone(PlainScheme)
        ' BrandID 999 is not among the brand scheme's alternatives, and the fourth refusal depends
        ' on that.
        Dim lines = Apr(Ask("license_register_dalmetro", phone & "&BrandID=999"))
        Dim key = lines("\License\LicenseKey")
        Dim customerNumber = lines("\License\CustomerNumber")
        Dim trial = Apr(Ask("license.activate.new.trial", NewPhone(PlainScheme)))

        Dim refusals = {
            Ask("license_register_phone", phone & Data(customerNumber, "NOSUCHKEY")),
            Ask("license_register_phone", phone & Data("other", key)),
            Ask("license_register_phone", NewPhone(BrandScheme) & Data(trial("\License\CustomerNumber"), trial("\License\LicenseKey"))),
            Ask("license_register_phone", NewPhone(BrandScheme) & Data(customerNumber, key)),
            Ask("license_register_phone", NewPhone(PlainScheme) & Data(customerNumber, key))}
        ' The refusals, in order, are an unknown key, a wrong customer number, a trial key on the
        ' brand scheme, a key on the brand scheme under brand 999, and a second plain phone while
        ' phone still holds the key.
        Assert.Equal({"LICENSE_NOT_FOUND", "LICENSE_UNKOWN_ERROR", "SchemeNotCompatible", "LICENSE_WRONG_BRAND", "LICENSE_COUNT_EXCEEDED"}, refusals.Select(Function(answer) answer("ResponseStatusString")))
        Assert.All(refusals, Sub(answer) Assert.Null(answer("LicenseKey")))
        Assert.All(refusals, Sub(answer) Assert.NotEqual("", answer("Error")))
    End Sub

End Class
