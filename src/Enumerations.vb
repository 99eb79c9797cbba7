Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports FenvoRix.Foundation
