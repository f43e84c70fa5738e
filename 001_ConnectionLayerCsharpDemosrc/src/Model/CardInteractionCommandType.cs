/*
 * Names the thirteen card interaction command kinds as enum members.
 */
namespace Connection.Layer.Csharp.Demo.src.Model;

public enum CardInteractionCommandType
{
    ATCA,
    ATBO,
    ATBS,
    ATBB,
    ATBP,
    ATCT,
    ATSO,
    ATSC,
    ATMF,
    ATSR,
    ATDA,
    ATDH,
    ATZC,
}
