Partial Public Class VeltaNoLibraryFolder

    ''' <summary>
    ''' The size group a thumbnail is shown in. Undefined (in no group) is another name of None;
    ''' the ...Thumbnail names are other names of the three sizes.
    ''' </summary>
    Public Enum ThumbnailSizes
        None = 0
        List = 1
        Small = 2
        Medium = 3
        Large = 4
        Undefined = None
        SmallThumbnail = Small
        MediumThumbnail = Medium
        LargeThumbnail = Large
    End Enum

End Class
