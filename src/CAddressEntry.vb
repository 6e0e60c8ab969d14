''' <summary>
''' Holds one address-book row: a display name and an address, each stripped of surrounding quotes
''' when assigned, four extra text columns that are trimmed on read, and a name/value collection
''' created on first use. Column2 is a second route to the same name, so both go through the same
''' cleanup. The EmailAddressesAsBlankNamesWanted flag changes what the Name getter returns.
''' </summary>
Friend Class CAddressEntry

    Private m_name As String
    Private m_address As String
    Private m_addressType As String
    Private m_column3 As String
    Private m_column4 As String
    Private m_column5 As String
    Private m_column6 As String
    Private m_columns As Collections.Specialized.NameValueCollection
    ''' <summary>
    ''' Used as a flag: any nonzero value makes the Name getter blank a name that only repeats the
    ''' address.
    ''' </summary>
    Private m_emailAddressesAsBlankNamesWanted As Integer
    Public Property EmailAddressesAsBlankNamesWanted() As Integer
        Get
            Return (m_emailAddressesAsBlankNamesWanted)
        End Get
        Set(ByVal value As Integer)
            m_emailAddressesAsBlankNamesWanted = value
        End Set
    End Property
    Public Property Name() As String
        Get
            ' The integer is tested as a Boolean, so any nonzero value enables this. Clearing
            ' m_name here is permanent, so later reads return an empty name even if the flag is
            ' reset afterwards.
            If (m_emailAddressesAsBlankNamesWanted) Then
                If (m_name = m_address) Then     'FYI: this occurs if we don't the load the contact, generally not what we're interested in but a testing environment issue
                    m_name = ""
                End If
            End If
            Name = Trim(m_name)
        End Get
        Set(ByVal value As String)
            m_name = Trim(value)

            ' One leading and one trailing double quote are removed first, then one single quote
            ' on each side. Because double quotes are checked first, '"Ann"' becomes "Ann".
            If Left(m_name, 1) = """" Then
                m_name = Mid(m_name, 2, Len(m_name) - 1)
            End If

            If Right(m_name, 1) = """" Then
                m_name = Mid(m_name, 1, Len(m_name) - 1)
            End If

            If Left(m_name, 1) = "'" Then
                m_name = Mid(m_name, 2, Len(m_name) - 1)
            End If

            If Right(m_name, 1) = "'" Then
                m_name = Mid(m_name, 1, Len(m_name) - 1)
            End If

            Dim Position As Integer
            Dim Position2 As Integer
            ' The part from the parenthesis onward is cut only when an @ follows it. For example,
            ' Ann Lee (ann@host) gives Position 8 and leaves Ann Lee, while Ann Lee (Sales) is
            ' kept whole.
            Position = InStr(1, m_name, " (") ' find an start of an email address
            If Position > 0 Then
                Position2 = InStr(Position, m_name, "@")
                If Position2 > 0 Then
                    m_name = Left(m_name, Position - 1)
                End If
            End If

        End Set
    End Property
    Public Property Address() As String
        Get
            Address = Trim(m_address)
        End Get
        Set(ByVal value As String)
            ' This uses the same quote stripping as Name but does no parenthesis handling. The
            ' Name getter compares against this stored value.
            m_address = Trim(value)

            If Left(m_address, 1) = """" Then
                m_address = Mid(m_address, 2, Len(m_address) - 1)
            End If

            If Right(m_address, 1) = """" Then
                m_address = Mid(m_address, 1, Len(m_address) - 1)
            End If

            If Left(m_address, 1) = "'" Then
                m_address = Mid(m_address, 2, Len(m_address) - 1)
            End If

            If Right(m_address, 1) = "'" Then
                m_address = Mid(m_address, 1, Len(m_address) - 1)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes go through Name, so this gets the cleanup on set and the blank-name rule on
    ''' get.
    ''' </summary>
    Public Property Column2() As String
        Get
            Column2 = Name
        End Get
        Set(ByVal value As String)
            Name = value
        End Set
    End Property
    Public Property Column3() As String
        Get
            Column3 = Trim(m_column3)
        End Get
        Set(ByVal value As String)
            m_column3 = (value)
        End Set
    End Property
    Public Property Column4() As String
        Get
            Column4 = Trim(m_column4)
        End Get
        Set(ByVal value As String)
            m_column4 = (value)
        End Set
    End Property
    Public Property Column5() As String
        Get
            Column5 = Trim(m_column5)
        End Get
        Set(ByVal value As String)
            m_column5 = (value)
        End Set
    End Property
    Public Property Column6() As String
        Get
            Column6 = Trim(m_column6)
        End Get
        Set(ByVal value As String)
            m_column6 = (value)
        End Set
    End Property
    ''' <summary>
    ''' Creates the collection on the first call and returns that same instance afterwards, so
    ''' entries added by callers stay with this object.
    ''' </summary>
    Public Function Columns() As Collections.Specialized.NameValueCollection
        If (m_columns Is Nothing) Then
            m_columns = New Collections.Specialized.NameValueCollection()
        End If
        Columns = m_columns
    End Function
End Class
