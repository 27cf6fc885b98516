' Names the two XML file kinds that an update step can target.
Imports System.Io
Imports System.Xml.Serialization
Imports ChinhDo.Transactions
Imports GalmelioMais.Core

Namespace MyXML
Friend Enum XML
    Config
    AppState
End Enum
End Namespace
