''' <summary>
''' Holds the header of a message exchanged with the server, made of a version, an issuer, a
''' receiver and a numeric ID, and writes it to or reads it from a GBXMLNode named "Header". The
''' constructor sets the defaults: Version "HSHIF25", empty Issuer and Receiver, and ID 0. Version
''' is the only field with a non-empty default, so a fresh header fails ConvertToXMLNode until
''' Issuer is set.
''' </summary>
Public Class GHeader

  Const NodeName                    As String = "Header"
  Const NodeNameVersion             As String = "Version"
  Const NodeNameIssuer              As String = "Issuer"
  Const NodeNameReceiver            As String = "Receiver"
  Const NodeNameId                  As String = "ID"

  Private mvarVersion               As String
  Private mvarIssuer                As String
  Private mvarReceiver              As String
  Private mvarId                    As Integer

  Public Property Version() As String
    Get
      Return mvarVersion
    End Get
    Set(ByVal Value As String)
      mvarVersion = Value
    End Set
  End Property

  Public Property Issuer() As String
    Get
      Return mvarIssuer
    End Get
    Set(ByVal Value As String)
      mvarIssuer = Value
    End Set
  End Property

  Public Property Receiver() As String
    Get
      Return mvarReceiver
    End Get
    Set(ByVal Value As String)
      mvarReceiver = Value
    End Set
  End Property

  Public Property Id() As Integer
    Get
      Id = mvarId
    End Get
    Set(ByVal Value As Integer)
      mvarId = Value
    End Set
  End Property

  ''' <summary>
  ''' Builds the node step by step, with Res carrying success. Version and Issuer are required, so
  ''' if either is empty Res turns False, later children are skipped and Nothing is returned instead
  ''' of a partial node. Receiver is added only when non-empty, and Id only when non-zero.
  ''' </summary>
  Public Function ConvertToXMLNode() As GBasic.GBXMLNode

    Dim RootNode                    As New GBasic.GBXMLNode
    Dim CurrentNode                 As GBasic.GBXMLNode
    Dim Res                         As Boolean

    ' Node XML Racine
    RootNode.Name = GHeader.NodeName

    ' Version
    Res = (Version <> "")
    If Res Then
      CurrentNode = New GBasic.GBXMLNode
      CurrentNode.Name = GHeader.NodeNameVersion
      CurrentNode.Value = Version
      Res = RootNode.AddChild(CurrentNode)
    End If

    ' Issuer
    If Res Then
      ' With Version "HSHIF25" and Issuer "", Res becomes False here, so Receiver and ID are never
      ' added and the method returns Nothing.
      Res = (Issuer <> "")
    End If
    If Res Then
      CurrentNode = New GBasic.GBXMLNode
      CurrentNode.Name = GHeader.NodeNameIssuer
      CurrentNode.Value = Issuer
      Res = RootNode.AddChild(CurrentNode)
    End If

    ' Receiver
    If Res And Receiver <> "" Then
      CurrentNode = New GBasic.GBXMLNode
      CurrentNode.Name = GHeader.NodeNameReceiver
      CurrentNode.Value = Receiver
      Res = RootNode.AddChild(CurrentNode)
    End If

    ' Id
    If Res And Id <> 0 Then
      CurrentNode = New GBasic.GBXMLNode
      CurrentNode.Name = GHeader.NodeNameId
      CurrentNode.Value = Id.ToString
      Res = RootNode.AddChild(CurrentNode)
    End If

    If Not Res Then
      RootNode = Nothing
    End If

    Return RootNode

  End Function

  ''' <summary>
  ''' The node must be named "Header", and Version and Issuer must both be present. Receiver and ID
  ''' are optional, as ConvertToXMLNode leaves them out when empty or 0, and when absent the current
  ''' values are kept. Fields read before a failure stay changed.
  ''' </summary>
  Public Function ConvertFromXMLNode(ByRef XMLHeader As GBasic.GBXMLNode) As Boolean

    Dim CurrentNode                 As GBasic.GBXMLNode
    Dim Res                         As Boolean

    ' Node XML racine
    Res = Not XMLHeader Is Nothing
    If Res Then
      Res = XMLHeader.Name = GHeader.NodeName
    End If

    ' Version
    If Res Then
      CurrentNode = XMLHeader.GetChildFromName(GHeader.NodeNameVersion)
      Res = Not CurrentNode Is Nothing
      If Res Then
        Me.Version = CurrentNode.Value
      End If
    End If

    ' Issuer
    If Res Then
      CurrentNode = XMLHeader.GetChildFromName(GHeader.NodeNameIssuer)
      Res = Not CurrentNode Is Nothing
      If Res Then
        Me.Issuer = CurrentNode.Value
      End If
    End If

    ' Receiver
    If Res Then
      CurrentNode = XMLHeader.GetChildFromName(GHeader.NodeNameReceiver)
      If Not CurrentNode Is Nothing Then
        Me.Receiver = CurrentNode.Value
      End If
    End If

    ' Id
    If Res Then
      CurrentNode = XMLHeader.GetChildFromName(GHeader.NodeNameId)
      If Not CurrentNode Is Nothing Then
        ' CInt is applied to the raw text, so a non-numeric ID raises an exception instead of
        ' making the method return False.
        Me.Id = CInt(CurrentNode.Value)
      End If
    End If

    Return Res

  End Function

  Private Sub Class_Initialize_Renamed()

    ' Initialisation des valeurs par défaut
    Version = "HSHIF25"
    Issuer = ""
    Receiver = ""
    Id = 0

  End Sub

  Public Sub New()

    Class_Initialize_Renamed()

  End Sub

End Class
