<%@ Application Language="VB" %>

<script runat="server">
    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' The procedure search of TestMapping.aspx looks in this hospital's procedures.
        Session("HoCode") = System.Configuration.ConfigurationManager.AppSettings("HoCode")
    End Sub
</script>
