namespace solviTra.ESignature
{
    /// <summary>
    /// İmza türü (SignerData.SignType); değerlerine kodda başvurulmuyor.
    /// </summary>
    public enum enumSignType
    {
    }
}
