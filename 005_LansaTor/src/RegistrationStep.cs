namespace LansaTor
{
    // The wizard's pages, in the order RegWiz shows them.
    internal enum RegistrationStep
    {
        Licensing,
        TrialDisclaimer,
        ElectronicRegistration,
        Completion
    }
}
