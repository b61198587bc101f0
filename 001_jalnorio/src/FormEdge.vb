''' <summary>
''' Empty partial form; other members are declared elsewhere in the project.
''' </summary>
Friend Class FormEdge

End Class
