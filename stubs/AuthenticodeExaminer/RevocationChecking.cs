// Stand-in for AuthenticodeExaminer.RevocationChecking (the package is not served here).
namespace AuthenticodeExaminer;

public enum RevocationChecking
{
    None,
    Offline,
    Online,
}
