namespace RedeAssistencial.Utils
{
    /// <summary>
    /// The same flat JSON string file as the postal client's <see cref="Correios.Utils.StringProvider"/>.
    /// </summary>
    public class StringProvider : Correios.Utils.StringProvider
    {
        public StringProvider(string arquivo) : base(arquivo) { }
    }
}
