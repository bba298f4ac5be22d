Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Data
Imports System.Xml.Serialization
Imports TalsaRen.Model
Imports AttendantPro.AP_Window_Manager
Imports BondTech.HotKeyManagement.WPF._4
Imports NLog
Imports MicroMvvm

''' <summary>This object contains all "Shortcuts" or "Macros" - Actions that are either custom or built in to the system.  This contains all the Actions that the system can perform.  This includes custom shortcuts, presence settings and search templates.  This object is NOT where the hotkey assignments are stored or called from.</summary>
Public NotInheritable Class ShortcutManager
    Inherits ObservableObject

    ''' <summary>
    ''' Per-instance logger; there is only ever one instance, created through Current.
    ''' </summary>
    Private logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Single shared instance, created lazily by Current and never replaced afterwards.
    ''' </summary>
    Private Shared manager As ShortcutManager

    'CollectionviewSource and Icollectionview need to be separate objects for the MenuSetup and ShortcutMenu to prevent issue with cloning when selecting item in one listbox causes the other listbox to show their selection.
    'These two objects are required to allow the shortcut listboxes on the setup and menu pages the ability to use filters.
    'These are both backed to the same mysetting collection.  The filter settings determine the visibility of the shortcuts on different pages.
    ''' <summary>Collectionviewsource for the QuickActionShortcuts in the Shortcut menu setup page object.  This controls display and filtering for the objects.</summary>
    Private _cvsQASMSetup As CollectionViewSource
    ''' <summary>Collectionview for the QuickActionShortcuts in the Shortcut menu setup page object.  This controls display and filtering for the objects.</summary>
    Public ReadOnly Property QASMSetup As ICollectionView
        Get
            ' Returns Nothing only while the source is unset; the constructor always sets it, so
            ' after construction the view is available.
            Return _cvsQASMSetup?.View
        End Get
    End Property

    ''' <summary>Collectionviewsource for the ShortcutMenuShortcuts in the Shortcut menu setup page object.  This controls display and filtering for the objects.</summary>
    Private _cvsShortcutMenuShortcuts As CollectionViewSource
    ''' <summary>Collectionview for the ShortcutMenuShortcuts in the menu setup page object.  This controls display and filtering for the objects.</summary>
    Public ReadOnly Property ShortcutMenuShortcuts As ICollectionView
        Get
            Return _cvsShortcutMenuShortcuts?.View
        End Get
    End Property

    ''' <summary>Collectionviewsource for the SavedSearchShortcuts in the Shortcut menu object.  This controls display and filtering for the objects.</summary>
    Private _cvsSavedSearchShortcuts As CollectionViewSource
    ''' <summary>Collectionview for the SavedSearchShortcuts in the Shortcut menu object.  This controls display and filtering for the objects.</summary>
    Public ReadOnly Property SavedSearchShortcuts As ICollectionView
        Get
            return _cvsSavedSearchShortcuts?.View
        End Get
    End Property

    ''' <summary>Collectionviewsource for the ConversationShortcuts in the Shortcut menu setup page object.  This controls display and filtering for the objects.</summary>
    Private _cvsConversationShortcuts As CollectionViewSource
    ''' <summary>Collectionview for the ConversationShortcuts in the Shortcut menu setup page object.  This controls display and filtering for the objects.</summary>
    Public ReadOnly Property ConversationShortcuts As ICollectionView
        Get
            Return _cvsConversationShortcuts?.View
        End Get
    End Property

    ''' <summary>Provides the list of shortcuts that are on the menu from the settings file for saving.</summary>
    Public ReadOnly Property CustomShortcutsList As List(Of LyncShortcuts)
        Get
            ' Returns a new list each call, so adding to or removing from it does not change the
            ' settings collection. If the setting is Nothing, this returns an empty list.
            Dim listofshortcuts = New List(Of LyncShortcuts)
            If My.Settings.QASCollection IsNot Nothing Then
                listofshortcuts = My.Settings.QASCollection.ToList()
            End If
            Return listofshortcuts
        End Get
    End Property

    ''' <summary>Provides the list of shortcuts that have hotkeys.  To be used for registering keys and assinging actions.</summary>
    Public ReadOnly Property CustomShortcutsListWithHotkeys As List(Of LyncShortcutWithHotkey)
        Get
            Dim listofshortcuts = New List(Of LyncShortcutWithHotkey)
            If My.Settings.QASCollection IsNot Nothing Then
                ' Keeps only items that are LyncShortcutWithHotkey or derive from it. Shortcuts
                ' without hotkey support are left out of registration and lookup.
                listofshortcuts = My.Settings.QASCollection.Where(Function(qas) TypeOf qas Is LyncShortcutWithHotkey).Select(Function(qas) CType(qas, LyncShortcutWithHotkey)).ToList()
            End If
            Return listofshortcuts
        End Get
    End Property

    ''' <summary>Provides the list of shortcuts that are appropriate for adding to saved searches in the shortcut menu.</summary>
    Public ReadOnly Property SavedSearchShortcutList As List(Of LyncShortcut_ShortcutMenu)
        Get
            Dim listofshortcuts = New List(Of LyncShortcut_ShortcutMenu)
            If My.Settings.QASCollection IsNot Nothing Then
                ' The shared filter admits only LyncShortcut_ShortcutMenu items, so the CType that
                ' follows cannot fail. This list and the SavedSearchShortcuts view use the same
                ' rule.
                listofshortcuts = My.Settings.QASCollection.Where(Function(qas) FilterSavedSearchShortcuts(qas)) _
                    .Select(Function(qas) CType(qas, LyncShortcut_ShortcutMenu)).ToList()
            End If
            Return listofshortcuts
        End Get
    End Property

    ''' <summary>Collectionviewsource for template list.</summary>
    Friend Property CvsShortcutTemplateList As CollectionViewSource

    ''' <summary>Collectionview for template list.</summary>
    Public ReadOnly Property ShortcutTemplateList As ICollectionView
        Get
            ' Returns Nothing if CvsShortcutTemplateList has been set to Nothing.
            Return CvsShortcutTemplateList?.View
        End Get
    End Property

    ''' <summary>List of Shortcut templates for display on the shortcut setup menu.</summary>
    Private _shortcutTemplateList As ObservableCollection(Of LyncShortcut_ShortcutMenu_Template)


    Private _selectedshortcut As LyncShortcut_ShortcutMenu
    Public Property SelectedShortcut() As LyncShortcut_ShortcutMenu
        Get
            Return _selectedshortcut
        End Get
        Set
            _selectedshortcut = Value
            RaisePropertyChanged("SelectedShortcut")
        End Set
    End Property

    Private _selectedshortcutmenutemplate As LyncShortcut_ShortcutMenu_Template
    Public Property SelectedShortcutMenuTemplate() As LyncShortcut_ShortcutMenu_Template
        Get
            Return _selectedshortcutmenutemplate
        End Get
        Set
            _selectedshortcutmenutemplate = Value
            RaisePropertyChanged("SelectedShortcutMenuTemplate")
        End Set
    End Property

    Private _customShortcutXML As String
    Public Property CustomShortcutXML() As String
        Get
            Return _customShortcutXML
        End Get
        Set
            _customShortcutXML = Value
            RaisePropertyChanged("CustomShortcutXML")
        End Set
    End Property


    Private Shared ReadOnly _syncLock As New Object()
    ''' <summary>
    ''' Handed to EnableCollectionSynchronization for QASCollection. Code that changes QASCollection
    ''' off the UI thread has to hold this same lock so the views stay consistent.
    ''' </summary>
    Private Shared _shortcutmenulock As Object = New Object()
    ''' <summary>
    ''' Separate lock for the template list, registered the same way as the QASCollection lock.
    ''' </summary>
    Private Shared _shortcutTemplateListLock As Object = New Object()

    Public Shared ReadOnly Property Current As ShortcutManager
        Get
            ' Fast path: once the instance exists, callers get it without taking the lock.
            If manager IsNot Nothing Then
                Return manager
            End If

            ' The second Nothing check inside the lock stops two threads that both passed the
            ' first check from each building an instance.
            SyncLock _syncLock
                If manager Is Nothing Then
                    'Do not take this call out!!!
                    manager = New ShortcutManager()
                End If
            End SyncLock

            Return manager
        End Get
    End Property

    ''' <summary>
    ''' Private so that Current is the only way to get an instance. The order matters: the old
    ''' collection is merged into QASCollection before the views are built over it. The template
    ''' list is filled only after its view and lock exist.
    ''' </summary>
    Private Sub New()
        logger.Trace("ShortcutManager_New: Enter")
        'Load up the custom shortcuts

        'Moving all shorcuts over just in case.
        If My.Settings.CustomShortcutsCollection IsNot Nothing Then
            ' Assumes QASCollection itself is not Nothing here.
            For Each shortcut In My.Settings.CustomShortcutsCollection
                My.Settings.QASCollection.Add(shortcut)
            Next

            ' Clearing after the copy means a later run finds the old collection empty and adds
            ' nothing twice.
            My.Settings.CustomShortcutsCollection.Clear()
        End If

        'Menu Setup collectionviewsource
        _cvsQASMSetup = New CollectionViewSource With {
            .Source = My.Settings.QASCollection
        }
        ' All four views share QASCollection as their source. Only their filters differ, so one
        ' add or remove shows up on every page the item passes.
        AddHandler _cvsQASMSetup.Filter, AddressOf FilterQASMSetupShortcuts

        'ShortcutMenu collectionviewsource
        _cvsShortcutMenuShortcuts = New CollectionViewSource With {
            .Source = My.Settings.QASCollection
        }
        AddHandler _cvsShortcutMenuShortcuts.Filter, AddressOf FilterShortcutMenuShortcuts

        'Saved search collectionviewsource
        _cvsSavedSearchShortcuts = New CollectionViewSource With {
            .Source = My.Settings.QASCollection
        }
        AddHandler _cvsSavedSearchShortcuts.Filter, AddressOf FilterSavedSearchShortcuts

        'Conversation collectionviewsource
        _cvsConversationShortcuts = New CollectionViewSource With {
            .Source = My.Settings.QASCollection
        }
        AddHandler _cvsConversationShortcuts.Filter, AddressOf FilterConversationShortcuts

        ' Lets WPF read QASCollection from other threads under _shortcutmenulock without
        ' cross-thread collection errors.
        BindingOperations.EnableCollectionSynchronization(My.Settings.QASCollection, _shortcutmenulock)

        'Setup object for ShortcutMenuTemplate list
        _shortcutTemplateList = New ObservableCollection(Of LyncShortcut_ShortcutMenu_Template)

        CvsShortcutTemplateList = New CollectionViewSource With {
            .Source = _shortcutTemplateList
        }
        BindingOperations.EnableCollectionSynchronization(_shortcutTemplateList, _shortcutTemplateListLock)
        ' Runs after EnableCollectionSynchronization, so the adds are made on an already
        ' registered collection.
        LoadShortcutTemplateList()
        logger.Trace("ShortcutManager_New: Exit")

    End Sub

    ''' <summary>
    ''' Fills the built-in templates. The add order is the display order unless the view is sorted.
    ''' These instances are shared and are copied with DeepCopy before they reach the user's set.
    ''' </summary>
    Private Sub LoadShortcutTemplateList()
        'Add templates here.  These need to be hard coded.

        Dim newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Blank - Change Call Forwarding",
                                                                                .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "<Enter Name Here>",
                                                                                                                                        .Action = New ChangeCallForwarding()
                                                                                                                                        }
                                                                                }
        ' Blank templates set only a placeholder name and an empty action, leaving the user to
        ' fill in the rest.
        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Blank - Call Contact",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "<Enter Name Here>",
                                                                            .Action = New CallContact()
                                                                            }
                                                                            }

        _shortcutTemplateList.Add(newshortcutteimplate)


        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Blank - Execute URL or EXE",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "<Enter Name Here>",
                                                                            .Action = New ExecuteURLorEXE()
                                                                            }
                                                                            }

        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Blank - Change Presence",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "<Enter Name Here>",
                                                                            .Action = New ChangePresence()
                                                                            }
                                                                            }

        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Blank - Saved Conversation",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "<Enter Name Here>",
                                                                            .Action = New SavedConversation()
                                                                            }
                                                                            }

        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Blank - Saved Search",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "<Enter Name Here>",
                                                                            .Action = New SavedSearch()
                                                                            }
                                                                            }

        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Blank - Group Voicemail",
                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "<Enter Name Here>",
                            .Action = New GroupVoicemail()
                            }
                            }

        _shortcutTemplateList.Add(newshortcutteimplate)

        ' The Hotkey text is stored as-is and is given to RegisterHotKey only after the shortcut
        ' is copied into QASCollection and registered.
        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Template - Show Missed Conversation",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "Missed Conversations",
                                                                                       .Description = "Open Missed Conversations in Outlook",
                                                                                       .Icon = "/Images/history-icon.png",
                                                                                       .Hotkey = "Shift + Control + F3",
                                                                                       .Action = New ExecuteURLorEXE() With {.URLorEXE = "outlook",
                                                                                                                                .Arguments = "/select ""outlook:Search Folders/Missed Conversations"" /recycle"
                                                                                                                                }
                                                                                       }
                                                                            }
        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Template - Show Missed Calls",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "Missed Calls",
                                                                                        .Description = "Open Missed Calls in Outlook",
                                                                                        .Icon = "/Images/history-icon.png",
                                                                                        .Action = New ExecuteURLorEXE() With {.URLorEXE = "outlook",
                                                                                                                              .Arguments = "/select ""outlook:Search Folders/Missed Calls"" /recycle"
                                                                                                                                }
                                                                                       }
                                                                            }

        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Template - Show Voicemail",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "Voicemail in Outlook",
                                                                                        .Description = "Open Voice Mail in Outlook",
                                                                                        .Icon = "/Images/history-icon.png",
                                                                                        .Action = New ExecuteURLorEXE() With {.URLorEXE = "outlook",
                                                                                                                              .Arguments = "/select ""outlook:Search Folders/Voice Mail"" /recycle"
                                                                                                                                }
                                                                                       }
                                                                            }

        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Template - Show Conversation History",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "Conversation History",
                                                                                        .Description = "Open Conversation History in Outlook",
                                                                                        .Icon = "/Images/history-icon.png",
                                                                                        .Action = New ExecuteURLorEXE() With {.URLorEXE = "outlook",
                                                                                                                              .Arguments = "/select ""outlook:Conversation History"" /recycle"
                                                                                                                                }
                                                                                       }
                                                                            }

        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Template - Call Contact",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "Call John",
                                                                                        .Description = "Call or transfer to John Doe",
                                                                                        .Icon = "/Images/EndpointIcons/otherphone-icon.png",
                                                                                        .Hotkey = "Shift + Control + F4",
                                                                                        .Action = New CallContact() With {.SipURI = "somebody@company.com"
                                                                                                                             }
                                                                                       }
                                                                            }

        _shortcutTemplateList.Add(newshortcutteimplate)

        ' Within the DTMF text, a comma sends a pause, and the trailing text is a hint for the
        ' user to replace.
        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Template - Call Conference",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "Call a conference",
                                                                                        .Description = "Call a conference and send the conference PIN.",
                                                                                        .Icon = "/Images/EndpointIcons/otherphone-icon.png",
                                                                                        .Action = New CallContact() With {.SipURI = "8005551234",
                                                                                        .DTMF = ",,12345#   Enter numbers to send as DTMF; , will send a pause"
                                                                                                                            }
                                                                                       }
                                                                            }

        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Template - Call Shared Voicemail",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "General Voicemail",
                                                                                        .Description = "Call the General Voicemail",
                                                                                        .Icon = "/Images/voicemail-icon.png",
                                                                                        .Action = New CallContact() With {.SipURI = "enter your subscriber access number or sip address",
                                                                                        .DTMF = "* extension # PIN #"
                                                                                                                         }
                                                                                       }
                                                                            }
        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Template - Custom Call Forwarding",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "Forward to <Enter Name>",
                                                                                        .Description = "Forward my calls to ....",
                                                                                        .Icon = "/Images/info.png",
                                                                                        .Action = New ChangeCallForwarding() With {.ForwardingType = ForwardingTypeEnum.Custom,
                                                                                        .CustomDestination = "enter a sip address or phone number"
                                                                                                                         }
                                                                                       }
                                                                            }
        _shortcutTemplateList.Add(newshortcutteimplate)

        newshortcutteimplate = New LyncShortcut_ShortcutMenu_Template With {.TemplateDescription = "Template - Edit Response Group",
                                                                            .TemplateShortcut = New LyncShortcut_ShortcutMenu With {.Name = "Edit Sales Group",
                                                                                        .Description = "This only works if the user has permissions to edit the response group.",
                                                                                        .Icon = "/Images/info.png",
                                                                                        .Action = New ExecuteURLorEXE() With {.URLorEXE = "Copy URL from RGS edit page...https://<enter FE pool FQDN here>/rgsconfig/Edit.aspx?id=162389ea-e1ec-4a3e-b6f8-8086b873e321"
                                                                                                                         }
                                                                                       }
                                                                            }
        _shortcutTemplateList.Add(newshortcutteimplate)

    End Sub

    ''' <summary>Clears the QAS setting and replaces it with the items in the shortcuts xml property</summary>
    Public Sub LoadShortcutsFromXML()

        ' A null or empty XML string leaves the current shortcuts and hotkeys untouched.
        Try
            If Not String.IsNullOrEmpty(CustomShortcutXML) Then
                ' Same root type as SaveShortcutsToXML. The XmlInclude attributes on LyncShortcuts
                ' let derived shortcut types round-trip.
                Dim serializer As New XmlSerializer(GetType(ObservableCollection(Of LyncShortcuts)))

                ' Deserialization happens before Clear. A parse error jumps to the Catch with
                ' QASCollection still holding its old items and their hotkeys.
                Dim loadedShortcuts = CType(serializer.Deserialize(New StringReader(CustomShortcutXML)), ObservableCollection(Of LyncShortcuts))

                ' Must run before Clear. Afterwards CustomShortcutsListWithHotkeys would be empty,
                ' and the old registrations could no longer be found by name.
                UnregisterShortcutHotkeys()

                ' The collection is cleared and refilled rather than replaced, so the four views
                ' and the synchronization lock stay attached to the same instance.
                My.Settings.QASCollection.Clear()
                For Each shortcut In loadedShortcuts
                    My.Settings.QASCollection.Add(shortcut)
                Next
                ' Registers hotkeys from the newly loaded set.
                RegisterShortcutHotkeys()
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.InnerException?.Message)
        End Try
    End Sub

    ''' <summary>Saves the QAS Shortcuts to the property CustomShortcutXML for saving.</summary>
    Public Sub SaveShortcutsToXML()
        Try
            'Option one - use a Stringwriter/reader pair to serialize without going to a file.  This is better.
            Using writer = New StringWriter()
                Dim serializer As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of LyncShortcuts)))
                ' Serializes the whole QASCollection, including shortcuts without hotkeys.
                serializer.Serialize(writer, My.Settings.QASCollection)
                CustomShortcutXML = writer.ToString()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.InnerException?.Message)
        End Try
    End Sub

    ''' <summary>Registers the hotkey for a shortcut.</summary>
    Public Function RegisterShortcutHotkey(apshortcut As LyncShortcutWithHotkey) As Boolean
        ' HotKeyNameUID is the key under which the hotkey is registered. ExecuteHotkeyShortcut
        ' looks the shortcut up by the same value.
        Return APHotkeyManager.Current.RegisterHotKey(apshortcut.HotKeyNameUID, apshortcut.Hotkey, apshortcut.HotkeyIsGlobal)
    End Function

    Public Sub UnregisterShortcutHotkey(lssm As LyncShortcutWithHotkey)
        ' Unregisters by the same HotKeyNameUID that was used to register.
        APHotkeyManager.Current.UnRegisterHotkey(lssm.HotKeyNameUID, CType(0, HotKeyManager.CheckKey))
    End Sub

    ''' <summary>Register hotkeys for all shortcuts with hotkeys in the QAS Collection.  Called after the XML is loaded.</summary>
    Public Sub RegisterShortcutHotkeys()

        ' Works on a fresh snapshot list, so changes to QASCollection during the loop do not
        ' affect the enumeration.
        For Each shortcut In CustomShortcutsListWithHotkeys
            RegisterShortcutHotkey(shortcut)
        Next
    End Sub

    ''' <summary>Unregister hotkeys for all shortcuts with hotkeys in the QAS Collection.  Called before XML is overriden.</summary>
    Public Sub UnregisterShortcutHotkeys()
        For Each shortcut In CustomShortcutsListWithHotkeys
            UnregisterShortcutHotkey(shortcut)
        Next
    End Sub

    ''' <summary>Calls the execute action for a hotkey shortcut or macro.</summary>
    Public Sub ExecuteHotkeyShortcut(HotkeyName As String)
        ' Only the first shortcut with a matching HotKeyNameUID runs. An unknown name does
        ' nothing.
        Dim lssm As LyncShortcutWithHotkey = CustomShortcutsListWithHotkeys.Where(Function(x) x.HotKeyNameUID = HotkeyName).FirstOrDefault
        If lssm IsNot Nothing Then
            If TypeOf lssm Is LyncShortcut_ShortcutMenu Then
                Dim lssm_cast = CType(lssm, LyncShortcut_ShortcutMenu)
                ' Menu shortcuts run with no parameter.
                If lssm_cast.ExecuteAction.CanExecute(Nothing) Then
                    lssm_cast.ExecuteAction.Execute(Nothing)
                End If
            End If
            If TypeOf lssm Is LyncShortcut_Conversation Then
                Dim lssm_cast = CType(lssm, LyncShortcut_Conversation)
                ' Conversation shortcuts need the current conversation. Without one, nothing runs.
                Dim parameter = MainViewModel.Current.CurrentConversation
                If parameter IsNot Nothing Then
                    If lssm_cast.ExecuteAction.CanExecute(parameter) Then
                        lssm_cast.ExecuteAction.Execute(parameter)
                    End If
                End If
            End If

        End If

    End Sub


    Private Sub AddTemplateToCurrentShortcutsExecute()

        'The selected shortcut and the selected template shortcut point to the same action.  As such they both change when I change one.
        'When I change one, the other has the same single value.
        'When I use selected shortcutMenutemplate, the selected shortcut is changed.  When both shortcuts point to the same object, and I change one, both change, even if I set them to two different objects.
        'If I use the selected shortcut, then it changes the template.
        'The property although not bound to the UI correctly causes the values to change in both or either.

        'To to fix this I've added a Deepcopy method to the shortcut manager.  It uses serialization to os and back to completley copy (unlink)

        ' After this copy, the new shortcut and its Action share no object with the template.
        Dim clone = DeepCopy(SelectedShortcutMenuTemplate.TemplateShortcut)
        My.Settings.QASCollection.Add(clone)
        ' Selecting the copy makes it the item that RemoveShortcutFromList acts on.
        SelectedShortcut = clone

    End Sub

    Private Function CanAddTemplateToCurrentShortcutsExecute() As Boolean
        ' Guards the TemplateShortcut read in AddTemplateToCurrentShortcutsExecute against a
        ' missing selection.
        Return SelectedShortcutMenuTemplate IsNot Nothing
    End Function

    Public ReadOnly Property AddTemplateToCurrentShortcuts As Input.ICommand
        Get
            Return New RelayCommand(AddressOf AddTemplateToCurrentShortcutsExecute, AddressOf CanAddTemplateToCurrentShortcutsExecute)

        End Get
    End Property

    Private Sub RemoveShortcutFromListExecute()

        Dim SelectedQAS = SelectedShortcut

        If SelectedQAS IsNot Nothing Then
            'SelectedQAs item is coming back as a LyncShortcuts and not as his child object.  Not sure why.  This fixes that.
            For Each item As LyncShortcuts In My.Settings.QASCollection
                ' Only the first matching item is removed.
                If item.Equals(SelectedQAS) Then
                    My.Settings.QASCollection.Remove(item)
                    ' Leaving the loop right after Remove is required. Continuing a For Each over
                    ' a changed ObservableCollection throws.
                    Exit For
                End If
            Next
        End If


    End Sub

    Private Function CanRemoveShortcutFromListExecute() As Boolean
        ' RemoveShortcutFromListExecute also checks for Nothing, so it stays harmless if run
        ' without this check.
        Return SelectedShortcut IsNot Nothing
    End Function

    Public ReadOnly Property RemoveShortcutFromList As Input.ICommand
        Get
            Return New RelayCommand(AddressOf RemoveShortcutFromListExecute, AddressOf CanRemoveShortcutFromListExecute)

        End Get
    End Property


    Private Sub ImportCustomShortcutXMLExecute()
        LoadShortcutsFromXML()
    End Sub

    Private Function CanImportCustomShortcutXMLExecute() As Boolean
        ' Always enabled; an empty CustomShortcutXML makes the import a no-op.
        Return True
    End Function

    Public ReadOnly Property ImportCustomShortcutXML As Input.ICommand
        Get
            Return New RelayCommand(AddressOf ImportCustomShortcutXMLExecute, AddressOf CanImportCustomShortcutXMLExecute)

        End Get
    End Property

    Private Sub ExportCustomShortcutXMLExecute()
        SaveShortcutsToXML()
    End Sub

    Private Function CanExportCustomShortcutXMLExecute() As Boolean
        ' Export is disabled while there is nothing to save.
        Return My.Settings.QASCollection IsNot Nothing AndAlso My.Settings.QASCollection.Count > 0
    End Function

    Public ReadOnly Property ExportCustomShortcutXML As Input.ICommand
        Get
            Return New RelayCommand(AddressOf ExportCustomShortcutXMLExecute, AddressOf CanExportCustomShortcutXMLExecute)

        End Get
    End Property

    ''' <summary>
    ''' Copies by round-tripping through XML. Only public read/write properties carry over; fields
    ''' and event subscriptions do not. T needs a public parameterless constructor. A derived
    ''' instance passed as a base T works only if that type is declared with XmlInclude.
    ''' </summary>
    Public Function DeepCopy(Of T)(item As T) As T
        Dim xml = String.Empty
        Dim serializer = New XmlSerializer(GetType(T))
        Using writer = New StringWriter()
            ' Deserialization goes through the property setters, so the Action setter hooks the
            ' copy's change handler again.
            serializer.Serialize(writer, item)
            xml = writer.ToString()
        End Using
        Return DirectCast(serializer.Deserialize(New StringReader(xml)), T)
    End Function

    Private Sub FilterQASMSetupShortcuts(sender As Object, e As FilterEventArgs)
        e.Accepted = If(TypeOf e.Item Is LyncShortcut_ShortcutMenu, True, False)
    End Sub

    Private Sub FilterShortcutMenuShortcuts(sender As Object, e As FilterEventArgs)

        ' AndAlso ensures the late-bound e.Item.Action is read only once the item is known to be a
        ' LyncShortcut_ShortcutMenu. Saved searches are left out here because the saved search
        ' view shows them.
        If TypeOf e.Item Is LyncShortcut_ShortcutMenu AndAlso Not TypeOf e.Item.Action Is SavedSearch Then
            e.Accepted = True
            Return
        End If

        e.Accepted = False

    End Sub

    Private Sub FilterSavedSearchShortcuts(sender As Object, e As FilterEventArgs)
        ' Uses the same shared rule as SavedSearchShortcutList, so the menu view and the list
        ' never disagree.
        e.Accepted = FilterSavedSearchShortcuts(e.Item)

    End Sub

    Private Shared Function FilterSavedSearchShortcuts(shortcut As Object) As Boolean
        'If the object is a lyncshortcut_shortcutmenu and the object action is a saved search, then it can be added to the saved search menu.
        If TypeOf shortcut Is LyncShortcut_ShortcutMenu Then
            ' A shortcut with no Action fails this TypeOf check and is excluded.
            If TypeOf shortcut?.Action Is SavedSearch Then
                Return True
            End If
        End If

        Return False

    End Function

    Private Sub FilterConversationShortcuts(sender As Object, e As FilterEventArgs)
        ' Accepts only conversation shortcuts. Whether they also show in other views depends on
        ' whether they are LyncShortcut_ShortcutMenu.
        e.Accepted = If(TypeOf e.Item Is LyncShortcut_Conversation, True, False)

    End Sub

End Class
