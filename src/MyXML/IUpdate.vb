' Describes a numbered update step that targets one XML file kind and runs against a path.
Namespace MyXML
Interface IUpdate
    Function Version() As Integer
    Function File() As XML
    Sub Run(path As String)
End Interface
End Namespace
