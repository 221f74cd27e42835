using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Text.RegularExpressions;
using SerialToEthernetConfigurator.Util;
using System.Net;

using SerialToEthernetConfigurator.Model;
using System.Globalization;

namespace SerialToEthernetConfigurator.ViewModel
{
  /// <summary>
  /// View model for the three bridge settings. Each setting keeps a stored value and an edited
  /// value, and the pair is compared to decide whether it is edited. Validity comes from the
  /// IDataErrorInfo indexer, which also drives the Apply button.
  /// </summary>
  class MainWindowViewModel : INotifyPropertyChanged, IDisposable, IDataErrorInfo
  {

    /// <summary>
    /// The Port check treats both bounds as inclusive, so 1025 and 65535 are accepted and 1024 is
    /// rejected.
    /// </summary>
    private const int MinPortValue = 1025; // first port able to be used
    private const int MaxPortValue = 65535; // last port able to be used

    /// <summary>
    /// Written only by the "Port" validation in the indexer, so it holds the last validated port. A
    /// failed parse leaves it at 0.
    /// </summary>
    private int intPort;

    public string applyButtonText = "Apply";
    private string currentServerAddress = ""; // Holds the ServerAddress that is saved in the registry
    private string currentVirtualPort = ""; // Holds the VirtualPort that is saved in the DosDevices
    #region Property Values

    #region Validity tests
    private bool isServerAddressValid = true;
    private bool isPortValid = true;
    private bool isVirtualPortValid = true;
    #endregion

    #endregion


    #region Private vars?
    private readonly AppLogic appLogic = new AppLogic();
    #endregion

    #region Public interface
    /// <summary>
    /// Properties must be loaded first, because the COM port check reads VirtualPort.
    /// </summary>
    public MainWindowViewModel()
    {
      this.InitializeProperties();

      // Read COM Port value
      this.CheckIfCOMPortValid();
    }

    /// <summary>
    /// Ensures the inputted COM port is valid.
    /// </summary>
    private void CheckIfCOMPortValid()
    {
      // If the COM port doesn't exist, set current value to ""
      if (appLogic.IsCOMPortValid(this.VirtualPort) == false)
      {
        // An empty value fails the COM pattern, so Apply stays disabled until a port is chosen.
        // The stored value is kept in CurrentVirtualPort.
        this.VirtualPort = "";
      }
    }

    /// <summary>
    /// Initialize model properties with values stored in the windows registry.
    /// </summary>
    private void InitializeProperties()
    {
      this.CurrentServerAddress = appLogic.GetServerAddressRegistryValueOrEmpty();
      // Stored as text, so edit detection is a string comparison.
      this.CurrentPort = appLogic.GetPortRegistryValueOrZero().ToString(CultureInfo.CurrentCulture);
      this.CurrentVirtualPort = appLogic.GetCOMPortValueOrEmpty();

      // "" and "0" mark a missing registry value. In that case a default is shown, and because it
      // differs from the stored value it counts as an edit, so Apply starts enabled.
      this.ServerAddress = (this.CurrentServerAddress == "") ? appLogic.GetDefaultServerAddress() : this.CurrentServerAddress;
      this.Port = (this.CurrentPort == "0") ? appLogic.GetDefaultPort().ToString(CultureInfo.CurrentCulture) : this.CurrentPort;
      this.VirtualPort = (this.CurrentVirtualPort == "") ? appLogic.GetDefaultCOMPort() : this.CurrentVirtualPort;
    }
    #endregion

    #region Observable model implementation

    public event PropertyChangedEventHandler PropertyChanged;
    private void OnPropertyChanged(string propertyName)
    {
      if (this.PropertyChanged != null)
      {
        this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
      }
    }
    #endregion


    #region Apply Command
    private RelayCommand applyCommand;

    /// <summary>
    /// Get the ApplyCommand.
    /// </summary>
    public ICommand ApplyCommand
    {
      get
      {

        // CanExecute always returns true, so Apply itself has to check whether applying is
        // allowed.
        if (this.applyCommand == null)
          this.applyCommand = new RelayCommand((param) => this.Apply(),
                                               (param) => true);
        return this.applyCommand;
      }
    }
    #endregion

    #region Apply Action
    /// <summary>
    /// Apply fields to the system.
    /// </summary>
    public void Apply()
    {
      // Guards calls made while fields are unedited or invalid, or while an apply is running.
      if (this.IsApplyButtonEnabled == false)
      {
        this.Applying = false;
        return;
      }
        

      // Raises IsApplyButtonEnabled, which now reads false.
      this.Applying = true; // This will briefly disable the Apply button to show that the apply command is being stored.

      ApplyEditedFields();
    }

    /// <summary>
    /// Apply edited fields to the registry.
    /// </summary>
    private void ApplyEditedFields()
    {

      // Use bitwise or to accumulate whether any edited setting failed, after all settings are tried
      Boolean anyFailure = false;

      // Try to store server address in registry
      anyFailure |= !this.SetServerAddressKey();

      // Try to store port in registry
      anyFailure |= !this.SetPortKey();

      // Try to store virtual port in registry
      anyFailure |= !this.SetVirtualPortKey();

      // Replace the connection only if every edited setting was stored
      if (anyFailure == false)
      {
        // Remove old connection
        appLogic.DeleteOldConnection(this.CurrentVirtualPort);

        // Hack - make changes
        this.CurrentServerAddress = this.ServerAddress;
        // These are overwritten only after the old connection has been removed using the previous
        // virtual port. Afterwards every Is...Edited is false, so Apply stays disabled until the
        // next edit.
        this.CurrentPort = this.Port;
        this.CurrentVirtualPort = this.VirtualPort;
        
        // Add new connection
        appLogic.AddNewConnection(this.ServerAddress, this.intPort, this.VirtualPort);
      } 
      else
      {
        // Reached when an edited field was not stored. The existing connection is left in place and
        // the stored values stay edited, so Apply can be tried again.
        MessageBox.Show("An error occurred while writing keys to the registry.");
        Log.WriteLine(Log.Verbosity.DEBUG, "An error occurred while writing keys to the registry.");
        Log.WriteLine(Log.Verbosity.DEBUG, ServerAddress);
        Log.WriteLine(Log.Verbosity.DEBUG, intPort.ToString());
        Log.WriteLine(Log.Verbosity.DEBUG, VirtualPort);
      }

      // Raises IsApplyButtonEnabled again.
      this.Applying = false; // This will enable the apply button again, so the user can apply new edits
    }

    /// <summary>
    /// Store server address in windows registry.
    /// Only store value if exists.
    /// </summary>
    private bool SetServerAddressKey()
    {
      // The registry is written only when the value is edited. An unedited value returns true,
      // as it needs no write.
      return !this.IsServerAddressEdited || appLogic.SetServerAddressKey(this.ServerAddress);
    }

    /// <summary>
    /// Store port in windows registry.
    /// Only store value as DWORD value if exists.
    /// </summary>
    private bool SetPortKey()
    {
      // Uses the number parsed during the last Port validation, not a fresh parse of Port.
      return !this.IsPortEdited || appLogic.SetPortKey(this.intPort);
    }

    /// <summary>
    /// Store virtual port in windows registry.
    /// Only store value if COM port already exists.
    /// </summary>
    private bool SetVirtualPortKey()
    {
      return !this.IsVirtualPortEdited || appLogic.SetCOMPortKey(this.VirtualPort);
    }
    #endregion

    #region Application Logic Properties

    /*
      Apply Button
    */

    public string ApplyButtonText
    {
      get
      {
        return this.applyButtonText;
      }
    }

    /// <summary>
    /// Gets or sets if the current state of the view-model is applying edits.
    /// </summary>
    private bool applying;
    public bool Applying
    {
      get
      {
        return this.applying;
      }
      set
      {
        // Notifies only on a real change, so re-applying the same state raises nothing.
        if (value != this.applying)
        {
          this.applying = value;
          OnPropertyChanged("Applying");
          OnPropertyChanged("IsApplyButtonEnabled");
        }
      }
    }

    /// <summary>
    /// Gets a value to whether any registry fields have been edited by user.
    /// </summary>
    public bool AreFieldsEdited
    {
      get
      {
        // At least one field must differ from its stored value before Apply is enabled.
        return this.IsVirtualPortEdited || this.IsServerAddressEdited || this.IsPortEdited;
      }
    }

    /// <summary>
    /// Gets a value indicating whether all edited registry fields are valid.
    /// </summary>
    public bool AreFieldsValid
    {
      get
      {
        return this.IsPortValid && this.IsServerAddressValid && this.IsVirtualPortValid;
      }
    }

    /// <summary>
    /// Gets a value indicating whether the apply button is enabled.
    /// </summary>
    public bool IsApplyButtonEnabled
    {
      get
      {
        // The validity flags are only as current as the last time the indexer ran for each field.
        return this.AreFieldsEdited && this.AreFieldsValid && this.Applying == false;
      }
    }

    /*
      ServerAddress
    */

    /// <summary>
    /// Gets the edited server address value for the registry.
    /// </summary>
    private string serverAddress;
    public string ServerAddress
    {
      get
      {
        return this.serverAddress;
      }

      set
      {
        if (value != this.serverAddress)
        {
          this.serverAddress = value;
          OnPropertyChanged("ServerAddress");
          OnPropertyChanged("EditedServerAddress");
          OnPropertyChanged("IsApplyButtonEnabled");
        }
      }
    }

    /// <summary>
    /// Gets the stored server address value in the registry.
    /// </summary>
    public string CurrentServerAddress
    {
      get
      {
        return this.currentServerAddress;
      } 
      set
      {
        if (value != this.currentServerAddress)
        {
          this.currentServerAddress = value;
          OnPropertyChanged("CurrentServerAddress");
          OnPropertyChanged("EditedServerAddress");
          OnPropertyChanged("IsApplyButtonEnabled");
        }
      }
    }

    /// <summary>
    /// Gets a value indicating whether the server address is edited.
    /// </summary>
    public bool IsServerAddressEdited
    {
      get
      {
        return this.CurrentServerAddress != this.ServerAddress;
      }
    }

    /*
      Port
    */

    /// <summary>
    /// Gets the edited port value for the registry.
    /// </summary>
    private string port;
    public string Port
    {
      get
      {
        return this.port;
      }

      set
      {
        if (value != this.port)
        {
          this.port = value;
          OnPropertyChanged("Port");
          OnPropertyChanged("EditedPort");
          OnPropertyChanged("IsApplyButtonEnabled");
        }
      }
    }

    /// <summary>
    /// Gets the stored port value in the registry.
    /// </summary>
    private string currentPort;
    public string CurrentPort
    {
      get
      {
        return this.currentPort;
      }
      set
      {
        if (value != this.currentPort)
        {
          this.currentPort = value;
          OnPropertyChanged("CurrentPort");
          OnPropertyChanged("EditedPort");
          OnPropertyChanged("IsApplyButtonEnabled");
        }
      }
    }

    /// <summary>
    /// Gets a value indicating whether the port is edited and ready to apply.
    /// </summary>
    public bool IsPortEdited
    {
      get
      {
        // "01025" and "1025" differ here, so that change counts as an edit.
        return this.CurrentPort != this.Port;
      }
    }

    /*
      VirtualPort
    */

    /// <summary>
    /// Gets the edited virtual port for the registry.
    /// </summary>
    private string virtualPort;
    public string VirtualPort
    {
      get
      {
        return this.virtualPort;
      }

      set
      {
        if (value != this.virtualPort)
        {
          virtualPort = value;
          OnPropertyChanged("VirtualPort");
          OnPropertyChanged("EditedVirtualPort");
          OnPropertyChanged("IsApplyButtonEnabled");
        }
      }
    }

    /// <summary>
    /// Gets the stored virtual port value in the windows registry.
    /// </summary>
    public string CurrentVirtualPort
    {
      get
      {
        return this.currentVirtualPort;
      }

      set
      {
        if (value != this.currentVirtualPort)
        {
          currentVirtualPort = value;
          OnPropertyChanged("CurrentVirtualPort");
          OnPropertyChanged("EditedVirtualPort");
          OnPropertyChanged("IsApplyButtonEnabled");
        }
      }
    }

    /// <summary>
    /// Gets a value indicating whether the virtual port is edited.
    /// </summary>
    public bool IsVirtualPortEdited
    {
      get
      {
        return this.CurrentVirtualPort != this.VirtualPort;
      }
    }
      #endregion

      #region IDataErrorInfo Members
      public string Error
      {
        // An empty column name falls through to the default case, so this always returns null.
        get { return this[String.Empty]; }
      }

      /// <summary>
      /// Besides returning the message, each case sets the matching validity flag and raises
      /// IsApplyButtonEnabled. The Port case also sets intPort, so applying depends on this having
      /// run.
      /// </summary>
      public string this[string columnName]
      {
        get
        {
          Regex COMRegex;

          switch (columnName)
          {
            case "ServerAddress":
              IPAddress address;
              // TryParse alone also accepts shorter forms such as "10.1" and IPv6 text. Requiring
              // four dot-separated parts limits input to dotted IPv4.
              if (IPAddress.TryParse(this.ServerAddress, out address) == false || this.ServerAddress.Split('.').Count() != 4)
              {
                this.IsServerAddressValid = false;
                return "Please enter a valid IP address.";
              }
              this.IsServerAddressValid = true;
              break;
            case "Port":
              // Rejects text that is not a whole number as well as values outside 1025 to 65535,
              // for example "80" or "70000".
              if (Int32.TryParse(this.Port, out intPort) == false || intPort < MinPortValue || intPort > MaxPortValue)
              {
                this.IsPortValid = false;
                return "Please enter a number between " + MinPortValue + " and " + MaxPortValue + ".";
              }
              this.IsPortValid = true;
              break;
            case "VirtualPort":
              // Requires upper-case "COM" followed by at least one digit. "com3", "COM" and ""
              // fail.
              COMRegex = new Regex("^COM\\d+$");
              if (COMRegex.IsMatch(this.VirtualPort) == false)
              {
                this.IsVirtualPortValid = false;
                return "Please select a COM port.";
              }
              this.IsVirtualPortValid = true;
              break;
            default:
              break;
          }

          return null;
        }
      }

    /// <summary>
    /// Gets or sets whether the server address is valid.
    /// </summary>
    public bool IsServerAddressValid
    {
      get { return this.isServerAddressValid; }
      set
      {
        if (value != this.isServerAddressValid)
        {
          this.isServerAddressValid = value;
          OnPropertyChanged("IsApplyButtonEnabled");
        }
      }
    }

    /// <summary>
    /// Gets or sets whether the port is valid.
    /// </summary>
    public bool IsPortValid
    {
      get { return this.isPortValid; }
      set
      {
        if (value != this.isPortValid)
        {
          this.isPortValid = value;
          OnPropertyChanged("IsApplyButtonEnabled");
        }
      }
    }

    /// <summary>
    /// Gets or sets whether the virtual port is valid.
    /// </summary>
    public bool IsVirtualPortValid
    {
      get { return this.isVirtualPortValid; }
      set
      {
        if (value != this.isVirtualPortValid)
        {
          this.isVirtualPortValid = value;
          OnPropertyChanged("IsApplyButtonEnabled");
        }
      }
    }
    #endregion

    #region IDisposable Members
    public void Dispose()
    {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }

    bool disposed = false;
    protected void Dispose(bool disposing)
    {
      if (this.disposed == false)
      {
        this.disposed = true;
      }
    }
    #endregion
  }
}
