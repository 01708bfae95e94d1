namespace Core
{
    /// <summary>
    /// Licence categories of the product installation.
    /// </summary>
    public enum EvalTypes
    {
        Expired,
        Eval,
        Full,
        NFRLicense,
        MultiServer,
        Consulting,
        // Other names callers use for the evaluation licence.
        Evaluation = Eval,
        SevenDaysTrial = Eval,
        Daily = Eval
    }
}
