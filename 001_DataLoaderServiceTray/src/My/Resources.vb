Imports System.IO

Namespace My.Resources

''' <summary>
''' The images and the font the forms draw with, embedded from the Resources folder.
''' </summary>
Public Module Resources

    ''' <summary>
    ''' Looks up an embedded resource by its exact manifest name. GetManifestResourceStream returns
    ''' Nothing when no resource has that name.
    ''' </summary>
    Private Function Stream(name As String) As Stream
        Return GetType(Resources).Assembly.GetManifestResourceStream(name)
    End Function

    ''' <summary>
    ''' Copies the decoded image into a new Bitmap, because an image made by FromStream needs its
    ''' stream open for its whole life and this stream closes on return. Each call reads and decodes
    ''' again and hands the caller a new Bitmap to own.
    ''' </summary>
    Private Function Image(name As String) As Bitmap
        Using source As Stream = Stream(name & ".png")
            Return New Bitmap(System.Drawing.Image.FromStream(source))
        End Using
    End Function

    ''' <summary>
    ''' The font file as a byte array, read again from the resource on each access by copying the
    ''' stream into memory.
    ''' </summary>
    Public ReadOnly Property OpenSans_Regular As Byte()
        Get
            Using source As Stream = Stream("OpenSans_Regular.ttf"), copy As New MemoryStream
                source.CopyTo(copy)
                Return copy.ToArray()
            End Using
        End Get
    End Property

    ''' <summary>
    ''' This and each property below load the PNG of the same name through Image. Two reads of one
    ''' property therefore give two separate bitmaps.
    ''' </summary>
    Public ReadOnly Property DataLoaderLogo As Bitmap
        Get
            Return Image("DataLoaderLogo")
        End Get
    End Property

    Public ReadOnly Property SettingsIcon As Bitmap
        Get
            Return Image("SettingsIcon")
        End Get
    End Property

    Public ReadOnly Property SettingsIconHover As Bitmap
        Get
            Return Image("SettingsIconHover")
        End Get
    End Property

    Public ReadOnly Property StatusStarted As Bitmap
        Get
            Return Image("StatusStarted")
        End Get
    End Property

    Public ReadOnly Property StatusOK As Bitmap
        Get
            Return Image("StatusOK")
        End Get
    End Property

    Public ReadOnly Property StatusError As Bitmap
        Get
            Return Image("StatusError")
        End Get
    End Property

    Public ReadOnly Property Access As Bitmap
        Get
            Return Image("Access")
        End Get
    End Property

    ''' <summary>
    ''' The data-source icons from here on are loaded the same way, one PNG per kind.
    ''' </summary>
    Public ReadOnly Property Cassandra As Bitmap
        Get
            Return Image("Cassandra")
        End Get
    End Property

    Public ReadOnly Property LDAP As Bitmap
        Get
            Return Image("LDAP")
        End Get
    End Property

    Public ReadOnly Property MariaDB As Bitmap
        Get
            Return Image("MariaDB")
        End Get
    End Property

    Public ReadOnly Property MongoDB As Bitmap
        Get
            Return Image("MongoDB")
        End Get
    End Property

    Public ReadOnly Property MySQL As Bitmap
        Get
            Return Image("MySQL")
        End Get
    End Property

    Public ReadOnly Property ODBC As Bitmap
        Get
            Return Image("ODBC")
        End Get
    End Property

    Public ReadOnly Property Oracle As Bitmap
        Get
            Return Image("Oracle")
        End Get
    End Property

    Public ReadOnly Property SQLServer As Bitmap
        Get
            Return Image("SQLServer")
        End Get
    End Property

    Public ReadOnly Property Postgres As Bitmap
        Get
            Return Image("Postgres")
        End Get
    End Property

End Module
End Namespace
