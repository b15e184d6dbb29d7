Imports jallaLia.Contracts

Friend Module ObjectTypeMapper

  Public Function ParseObjectType(ByVal typeName As String) As IActivator.EObjectType

    Select Case typeName
      Case IActivator.EObjectType.Client.ToString
        Return IActivator.EObjectType.Client
      Case IActivator.EObjectType.Both.ToString
        Return IActivator.EObjectType.Both
      Case IActivator.EObjectType.[Single].ToString
        Return IActivator.EObjectType.[Single]
      Case IActivator.EObjectType.Database.ToString
        Return IActivator.EObjectType.Database
      Case IActivator.EObjectType.Multi.ToString
        Return IActivator.EObjectType.Multi
      Case IActivator.EObjectType.Site.ToString
        Return IActivator.EObjectType.Site
      Case IActivator.EObjectType.Quicktime.ToString
        Return IActivator.EObjectType.Quicktime
      Case IActivator.EObjectType.Cluster.ToString
        Return IActivator.EObjectType.Cluster
      Case Else
        Return IActivator.EObjectType.Unknown
    End Select
  End Function


  Public Function GetObjectTypeName(ByVal sz As IActivator.EObjectType) As String

    Select Case sz
      Case IActivator.EObjectType.Client
        Return IActivator.EObjectType.Client.ToString
      Case IActivator.EObjectType.Both
        Return IActivator.EObjectType.Both.ToString
      Case IActivator.EObjectType.[Single]
        Return IActivator.EObjectType.[Single].ToString
      Case IActivator.EObjectType.BothLegacy
        Return IActivator.EObjectType.Both.ToString
      Case IActivator.EObjectType.Database
        Return IActivator.EObjectType.Database.ToString
      Case IActivator.EObjectType.Multi
        Return IActivator.EObjectType.Multi.ToString
      Case IActivator.EObjectType.Site
        Return IActivator.EObjectType.Site.ToString
      Case IActivator.EObjectType.Quicktime
        Return IActivator.EObjectType.Quicktime.ToString
      Case IActivator.EObjectType.QuicktimeLegacy
        Return IActivator.EObjectType.Quicktime.ToString
      Case IActivator.EObjectType.Cluster
        Return IActivator.EObjectType.Cluster.ToString
      Case Else
        Return IActivator.EObjectType.Unknown.ToString
    End Select
  End Function

End Module
