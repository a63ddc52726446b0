' Drives the running site (start.sh) as a browser does, and makes the rows the tests need in its database.
Public Class Site
    Public Const Address As String = "http://127.0.0.1:8080/"
    Private Const ConnectionString As String = "Host=127.0.0.1;Port=5432;Database=pharmacy;Username=pharmacy;Password=pharmacy"
    Private Shared ReadOnly Serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
    Private ReadOnly _client As New System.Net.Http.HttpClient(New System.Net.Http.HttpClientHandler With {.CookieContainer = New System.Net.CookieContainer()}) With {.BaseAddress = New Uri(Address)}

    ' A code of its own for each test, so that its rows stand apart from any others.
    Public Shared Function NewKey() As String
        Return "t" & Guid.NewGuid().ToString("N").Substring(0, 7)
    End Function

    Public Shared Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using _con As New Npgsql.NpgsqlConnection(ConnectionString), _cmd As New Npgsql.NpgsqlCommand(text, _con)
            For _index = 0 To values.Length - 1
                _cmd.Parameters.AddWithValue("p" & _index, values(_index))
            Next
            _con.Open()
            Return _cmd.ExecuteScalar()
        End Using
    End Function

    ' An item named code & " tablet" in the store, with its category and generic.
    Public Shared Sub AddItem(ByVal store As String, ByVal code As String, ByVal category As String, ByVal generic As String,
                              ByVal qoh As Integer, ByVal outlet As Integer, ByVal min As Integer, ByVal med As Integer, ByVal max As Integer)
        Sql("INSERT INTO ph_medcategory VALUES (@p0, @p0 || ' category', @p0) ON CONFLICT DO NOTHING", category)
        Sql("INSERT INTO ph_generic VALUES (@p0, @p0 || ' generic', @p0) ON CONFLICT DO NOTHING", generic)
        Sql("INSERT INTO ph_item (it_code, itc_desc, itc_alias, mc_code, cm_code) VALUES (@p0, @p0 || ' tablet', @p0, @p1, @p2)", code, category, generic)
        Sql("INSERT INTO ph_itemstore VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", code, store, qoh, outlet, min, med, max)
    End Sub

    ' A purchase order of the item from supplier & " Pharma", and goods received against it.
    Public Shared Sub AddPurchase(ByVal po As String, ByVal item As String, ByVal store As String, ByVal supplier As String, ByVal qty As Integer,
                                  ByVal free As Integer, ByVal rate As Double, ByVal receivedQty As Integer, ByVal receivedFree As Integer)
        Sql("INSERT INTO ph_supplier VALUES (@p0, @p0 || ' Pharma') ON CONFLICT DO NOTHING", supplier)
        Sql("INSERT INTO ph_po VALUES (@p0, @p1, now(), @p2, @p3, @p4, @p5, @p6)", po, item, supplier, store, qty, free, rate)
        Sql("INSERT INTO ph_grn VALUES (@p0, @p1, now(), @p2, @p3, @p4)", po, item, receivedQty, receivedFree, rate)
    End Sub

    Public Function GetPage(ByVal path As String) As String
        Return _client.GetStringAsync(path).Result
    End Function

    Public Function SignIn(ByVal store As String, Optional ByVal query As String = "") As String
        Return GetPage("SignIn.ashx?UserCode=tester&HoCode=H1&StoreCounter=" & store & "&ReturnUrl=" & Uri.EscapeDataString("/PurchaseOrderPreparation.aspx" & query))
    End Function

    ' Posts the page's form back as the browser would, with __EVENTTARGET and the named fields changed.
    Public Function PostBack(ByVal html As String, ByVal target As String, ByVal ParamArray changes() As String) As String
        Dim _fields = Fields(html)
        _fields("__EVENTTARGET") = target
        For _index = 0 To changes.Length - 1 Step 2
            _fields(changes(_index)) = changes(_index + 1)
        Next
        Dim _body = String.Join("&", _fields.Select(Function(f) Net.WebUtility.UrlEncode(f.Key) & "=" & Net.WebUtility.UrlEncode(f.Value)))
        Dim _action = Web.HttpUtility.HtmlDecode(Attribute(Regex.Match(html, "<form [^>]*>").Value, "action"))
        Dim _response = _client.PostAsync(_action, New Net.Http.StringContent(_body, Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result
        Return _response.Content.ReadAsStringAsync().Result
    End Function

    ' Calls a page method with its arguments as JSON and gives back its answer.
    Public Function Method(ByVal name As String, ByVal arguments As Object) As String
        Dim _content = New Net.Http.StringContent(Serializer.Serialize(arguments), Text.Encoding.UTF8, "application/json")
        Dim _answer = _client.PostAsync("PurchaseOrderPreparation.aspx/" & name, _content).Result.Content.ReadAsStringAsync().Result
        Return Serializer.Deserialize(Of Dictionary(Of String, Object))(_answer)("d")
    End Function

    ' The values the form would post: inputs other than buttons, checked boxes, and the selected (or first) option of each select.
    Public Shared Function Fields(ByVal html As String) As Dictionary(Of String, String)
        Dim _fields As New Dictionary(Of String, String)
        For Each _tag As Match In Regex.Matches(html, "<input [^>]*>")
            Dim _name = Attribute(_tag.Value, "name"), _type = Attribute(_tag.Value, "type")
            If _name Is Nothing OrElse _type = "button" OrElse (_type = "checkbox" AndAlso Not _tag.Value.Contains("checked")) Then Continue For
            _fields(_name) = Web.HttpUtility.HtmlDecode(If(Attribute(_tag.Value, "value"), If(_type = "checkbox", "on", "")))
        Next
        For Each _select As Match In Regex.Matches(html, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim _options = Regex.Matches(_select.Groups(2).Value, "<option [^>]*>").Cast(Of Match)().Select(Function(o) o.Value)
            _fields(_select.Groups(1).Value) = Attribute(If(_options.FirstOrDefault(Function(o) o.Contains("selected")), _options.First()), "value")
        Next
        Return _fields
    End Function

    Public Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        Dim _match = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(_match.Success, _match.Groups(1).Value, Nothing)
    End Function
End Class
