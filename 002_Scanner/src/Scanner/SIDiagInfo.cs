/*
 * Empty abstract base shared by the diagnostic info record classes.
 */
namespace Scanner
{
    public abstract class SIDiagInfo { }
}
