/*
 * User roles in declaration order, Observer 0 through PlanningEngineer 3.
 */
namespace Ixmetia.DTMKit.FDT
{
    public enum UserLevel
    {
        Observer,
        Operator,
        Maintenance,
        PlanningEngineer
    }
}
