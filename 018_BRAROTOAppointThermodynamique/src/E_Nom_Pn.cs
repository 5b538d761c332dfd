namespace BRAROTO_Appoint_Thermodynamique
{
    /// <summary>
    /// Nominal node of the ground-to-water tables, given to Create_Matrices_sol_eau_Ecs as
    /// { downstream index, upstream index }: downstream row 4 as for the other hot-water
    /// machines, upstream column 2 as in the heating choice { 1, 2 }.
    /// </summary>
    public enum E_Nom_Pn
    {
        Nom_B0 = 2,
        Nom_Theta_Aval4 = 4,
    }
}
