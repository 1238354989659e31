/*
 * Carries a numpad password outcome: a result type, a command to run and an integer value, all of
 * them settable.
 */
using PelroVan.WPF.Enums;
using SiMon_Common.Enums;
using System.Windows.Input;

namespace PelroVan.WPF.Models;

public class NumpadPasswordResult
{
    public PasswordNumpadResultType ResultType  { get; set; }

    public ICommand                 ResultCommand { get; set; }

    public int                      Value        { get; set; }
}
