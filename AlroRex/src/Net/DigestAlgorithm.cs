namespace AlroRex.Net
{
    public enum DigestAlgorithm
    {
        Sha1,
        Sha256
    }
}
