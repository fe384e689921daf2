''' <summary>
''' The public key that licence signatures are checked against; Licenses compares it with the
''' PubKey resource. Placeholder key: its private half was discarded when it was made, so no
''' licence file verifies against it.
''' </summary>
Friend NotInheritable Class PubKey
    Friend Shared ReadOnly PublicKey As XElement = <RSAKeyValue><Modulus>22Y4MUl0Dcf4BmjiBDaHFwY/MawYr9uM3+Yvfe+eEP5dAay2iiYbgi0FxO+XIu0U3okeJWqRpJ0r+pwQA1+eX4I0+Ed/RzV3rEIxTpgXJFem0JUX+UgQaV2Way0aZyE2sebnQuk1pjco6ob6DCli41+02sZmn2kYsOw8O0ueHfuRLfL40Bamzci931xsuGQcdA74XbEjQNlAMMC7YdxPNFyEMJ4Wj4yVpu50zUUZ+UUFAm3a6nrWV/rmmmpKUbsYHGG8d64Sc233RtxoNoR+mBiDEPQuixgDSDE5gQTqTHc0mydyDWXsCUqC7D0vH//mFOVD0Hnj7iia3/TOJO2ifw==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>

    Private Sub New()
    End Sub
End Class
