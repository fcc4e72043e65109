Namespace BusinessLayer

    ''' <summary>
    ''' Marker for the extract classes the general-ledger form creates and then leaves alone;
    ''' their constructors run the whole export, so callers need no members.
    ''' </summary>
    Friend Interface IEtl
    End Interface

End Namespace
