' Hash algorithm choices as distinct powers of two, 1 through 32; zero matches none.
Namespace Crypto.Enums
    Public Enum HashAlgorithms
        Md5 = 1
        Sha1 = 2
        Sha256 = 4
        Sha384 = 8
        Sha512 = 16
        Ripemd160 = 32
    End Enum
End Namespace
