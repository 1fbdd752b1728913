/*
 * Declares two integer-backed enums: State numbers order processing states, and BelegWirkung
 * numbers a document's effect, whose values Belege casts to int when it calls cState.UpdateState.
 */
namespace Meltedor.ShopwareServiceOrders
{
    internal enum State
    {
        StateInBearbeitung = 1,
        StateKomplettAbgeschlossen = 2,
        StateTeilweiseAbgeschlossen = 3,
        StateStorniert = 4,
        StateLieferBereit = 5,
        StateTeilweiseAusgeliefert = 6,
        StateKomplettAusgeliefert = 7,
        StateOhne = 10
    }

    internal enum BelegWirkung
    {
        Bestellt = 1,
        Geliefert = 2,
        Berechnet = 3,
        BestelltGeliefert = 4,
        GeliefertBerechnet = 5,
        BestelltGeliefertBerechnet = 6
    }
}
