' Tracks unsaved changes; the flag is excluded from Newtonsoft, System.Text.Json and XML
' serialization.
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

Public Interface ISavable

    <Newtonsoft.Json.JsonIgnore>
    <JsonIgnore>
    <XmlIgnore>
    Property HasUnsavedChanges As Boolean


End Interface
