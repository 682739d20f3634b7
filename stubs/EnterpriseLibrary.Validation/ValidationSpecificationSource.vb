' Stand-in for Enterprise Library's Validation block (see README.md): where a validator takes its rules from.

Public Enum ValidationSpecificationSource
    Attributes
    Configuration
    Both
End Enum
