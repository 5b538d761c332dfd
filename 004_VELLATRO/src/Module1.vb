Module Module1

  ' programme cxml pour traitement des fichiers xml
    ' utilisé dans VELLATRO via les dll (vellatro...)


    Sub Main()
        ' programme appelé par le bat lancé avec les fichier .xml :  cxml.bat f:/sdfgsd/dir/file.thce
        ' création de l'environnement travail dans le même répertoire que le projet .thce
        Dim Proj As New VELLATRO_PROJET
        ' Input and output paths below are built from the application directory, not from the
        ' current directory.
        ChDir(My.Application.Info.DirectoryPath)
        Proj.XMLLoad(My.Application.Info.DirectoryPath & "/projet.xml")
        ' le premier parametre est utilisé en cas de sortie xsl 
        Dim RES As String = Proj.RUN("")
        ' la sauvegarde permet de mettre en forme
        Proj.save(My.Application.Info.DirectoryPath & "/tmp.xml")
        Proj = Nothing
    End Sub

End Module
