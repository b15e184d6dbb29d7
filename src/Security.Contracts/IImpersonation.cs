using System.Security.Principal;
using System.Security;

namespace Security.Contracts
{
    // -------------------------------
    // IImpersonation 
    // -------------------------------
    #region IImpersonation
    /// <summary>
    /// Stellt Grundfunktionen zum Imitieren
    /// eines angegebenen Benutzerkontos zur
    /// Verfügung.
    /// </summary>
    public interface IImpersonation
    {
        /// <summary>
        /// Referenz auf die WindowsIdentity
        /// des imitierten Benutzers.
        /// </summary>
        System.Security.Principal.WindowsIdentity Identity { get; }

        /// <summary>
        /// Imitiert den angegebenen Benutzer.
        /// </summary>
        /// <param name="userName">
        /// Kontoname eines Benutzer bzw.
        /// Computer-Account in der Form
        /// Kontoname:c.f. Attribut User_Pricipal_Name UPN
        /// Account.User@Domain.Name or Account_Name DNAME
        /// Domain\User or Domain\COMPUTER$
        /// </param>
        /// <param name="domainName">
        /// Domänennmae ist in UPN (User Priceipal Name) nicht erwünscht wird aber in _DNAME benötigt</param>
        /// <param name="passWord">
        /// Password des Contextes für dessen Benutzername
        /// </param>
        bool Impersonate(string userName, string domainName, string passWord);

        /// <summary>
        /// Beendet die Imitierung.
        /// </summary>
        void UnImpersonate();

        /// <summary>
        /// ist der impersonate-Anwender ein gewisser vordefinierter Typ, wie z.B Administrator
        /// </summary>
        /// <param name="role">zu prüfende Rolle</param>
        bool IsInRole(WindowsBuiltInRole role);

        /// <summary>
        /// Declared here as a plain method rather than through IDisposable, so a using block on an
        /// IImpersonation reference does not call it. Callers must invoke it explicitly once they
        /// have finished acting under the impersonated account.
        /// </summary>
        void Dispose();
    } // interface IImpersonation
    #endregion

}; // ns Contracts
