' A small stand-in for the Blend SDK interactivity (System.Windows.Interactivity / Microsoft.Expression.Interactions) written for this project.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.microsoft.com/expression/2010/interactivity", "Interactivity")>
<Assembly: XmlnsDefinition("http://schemas.microsoft.com/expression/2010/interactions", "Interactivity")>
