' Stand-in for the ADOX COM library (Microsoft ADO Ext. for DDL and Security), which can't be had here.
' It holds the one member the programs call, Catalog.Create, and hands the call on to the real ADOX
' through late binding where COM has one (Windows). This machine has neither COM nor the Jet engine,
' so here Create fails as an Access database would fail to open.
Public Class Catalog

    Public Function Create(ByVal ConnectString As String) As Object
        Dim real As Object = CreateObject("ADOX.Catalog")
        ' Without COM, CreateObject finds this very class by its name.
        If TypeOf real Is Catalog Then Throw New NotSupportedException("ADOX.Catalog (Jet) is not available on this machine.")
        Return real.Create(ConnectString)
    End Function

End Class
