' The rest of Traduzioni: the translation table that EnsureCache reads, one line per key in the
' form <key it="..." en="..." es="..."/>. A missing language falls back as Traduci says.
Partial Public Class Traduzioni
	''' <summary>
	''' Shared, so there is a single flag for the whole process rather than one per instance; like
	''' any Boolean field it starts as False.
	''' </summary>
	Private Shared _cacheInitialized As Boolean

	''' <summary>
	''' A Shared ReadOnly literal, assigned once when the type is initialized and never changed
	''' afterwards. Inside this Visual Basic string each doubled quote stands for one quote
	''' character, so an entry reads as &lt;config.salva it="Salva" en="Save"/&gt;. The text opens
	''' with a line break right after the first quote. Every entry here carries only the it and en
	''' attributes, so any other language depends on the fallback. Spaces inside the quotes, as in "
	''' dalle " or "Errore da ", belong to the translated text itself.
	''' </summary>
	Private Shared ReadOnly input As String = "
<bsod.wincrash.nomelog it=""Arresto anomalo di Windows (BSOD)"" en=""Windows crash (BSOD)""/>
<config.energy it=""Abilita Energy"" en=""Enable Energy""/>
<config.gruppo it=""Configurazione"" en=""Configuration""/>
<config.ko it=""Connessione al collettore non riuscita"" en=""Connection to the collector failed""/>
<config.ok it=""Connessione al collettore riuscita"" en=""Connection to the collector succeeded""/>
<config.porta it=""Porta:"" en=""Port:""/>
<config.salva it=""Salva"" en=""Save""/>
<config.script it=""Applica criteri di Audit"" en=""Apply audit policies""/>
<config.titolo it=""Configurazione BlogRT"" en=""BlogRT configuration""/>
<configurazione.servizio.descrizione it=""Servizio che mantiene attivi BlogRT e BlogTransfer"" en=""Service that keeps BlogRT and BlogTransfer running""/>
<events.0xc0000064 it=""Nome utente inesistente"" en=""User name does not exist""/>
<events.0xc000006a it=""Password errata"" en=""Wrong password""/>
<events.0xc000006d it=""Nome utente o dati di autenticazione errati"" en=""Bad user name or authentication information""/>
<events.0xc000006e it=""Restrizione dell'account"" en=""Account restriction""/>
<events.0xc000006f it=""Accesso fuori dall'orario consentito"" en=""Logon outside the allowed hours""/>
<events.0xc0000070 it=""Accesso da workstation non consentita"" en=""Logon from a workstation not allowed""/>
<events.0xc0000071 it=""Password scaduta"" en=""Password expired""/>
<events.0xc0000072 it=""Account disabilitato"" en=""Account disabled""/>
<events.0xc0000133 it=""Orologio non sincronizzato con il controller di dominio"" en=""Clock out of sync with the domain controller""/>
<events.0xc000015b it=""Tipo di accesso non concesso su questo computer"" en=""Logon type not granted on this computer""/>
<events.0xc000018c it=""Relazione di trust con il dominio non riuscita"" en=""Trust relationship with the domain failed""/>
<events.0xc0000192 it=""Servizio Netlogon non avviato"" en=""Netlogon service not started""/>
<events.0xc0000193 it=""Account scaduto"" en=""Account expired""/>
<events.0xc0000224 it=""Cambio password richiesto al prossimo accesso"" en=""Password change required at next logon""/>
<events.0xc0000234 it=""Account bloccato"" en=""Account locked out""/>
<events.0xc0000380 it=""Errore della smart card"" en=""Smart card error""/>
<events.0xc0000413 it=""Computer non autorizzato ad autenticarsi"" en=""Computer not allowed to authenticate""/>
<events.4648.explorer it=""Accesso a risorsa con credenziali esplicite"" en=""Resource access with explicit credentials""/>
<events.4648.remote it=""Accesso remoto con credenziali esplicite"" en=""Remote logon with explicit credentials""/>
<events.4648.smb it=""Accesso a cartella condivisa (SMB) con credenziali esplicite"" en=""Shared folder (SMB) access with explicit credentials""/>
<events.4648 it=""Accesso con credenziali esplicite"" en=""Logon with explicit credentials""/>
<events.4727 it=""Creato gruppo globale di sicurezza"" en=""Security-enabled global group created""/>
<events.4728 it=""Membro aggiunto a gruppo globale di sicurezza"" en=""Member added to a security-enabled global group""/>
<events.4729 it=""Membro rimosso da gruppo globale di sicurezza"" en=""Member removed from a security-enabled global group""/>
<events.4730 it=""Eliminato gruppo globale di sicurezza"" en=""Security-enabled global group deleted""/>
<events.4731 it=""Creato gruppo locale di sicurezza"" en=""Security-enabled local group created""/>
<events.4732 it=""Membro aggiunto a gruppo locale di sicurezza"" en=""Member added to a security-enabled local group""/>
<events.4733 it=""Membro rimosso da gruppo locale di sicurezza"" en=""Member removed from a security-enabled local group""/>
<events.4734 it=""Eliminato gruppo locale di sicurezza"" en=""Security-enabled local group deleted""/>
<events.4735 it=""Modificato gruppo locale di sicurezza"" en=""Security-enabled local group changed""/>
<events.4737 it=""Modificato gruppo globale di sicurezza"" en=""Security-enabled global group changed""/>
<events.4739 it=""Modificati i criteri di dominio"" en=""Domain policy changed""/>
<events.4744 it=""Creato gruppo locale di distribuzione"" en=""Distribution local group created""/>
<events.4745 it=""Modificato gruppo locale di distribuzione"" en=""Distribution local group changed""/>
<events.4746 it=""Membro aggiunto a gruppo locale di distribuzione"" en=""Member added to a distribution local group""/>
<events.4747 it=""Membro rimosso da gruppo locale di distribuzione"" en=""Member removed from a distribution local group""/>
<events.4748 it=""Eliminato gruppo locale di distribuzione"" en=""Distribution local group deleted""/>
<events.4749 it=""Creato gruppo globale di distribuzione"" en=""Distribution global group created""/>
<events.4750 it=""Modificato gruppo globale di distribuzione"" en=""Distribution global group changed""/>
<events.4751 it=""Membro aggiunto a gruppo globale di distribuzione"" en=""Member added to a distribution global group""/>
<events.4752 it=""Membro rimosso da gruppo globale di distribuzione"" en=""Member removed from a distribution global group""/>
<events.4753 it=""Eliminato gruppo globale di distribuzione"" en=""Distribution global group deleted""/>
<events.4754 it=""Creato gruppo universale di sicurezza"" en=""Security-enabled universal group created""/>
<events.4755 it=""Modificato gruppo universale di sicurezza"" en=""Security-enabled universal group changed""/>
<events.4756 it=""Membro aggiunto a gruppo universale di sicurezza"" en=""Member added to a security-enabled universal group""/>
<events.4757 it=""Membro rimosso da gruppo universale di sicurezza"" en=""Member removed from a security-enabled universal group""/>
<events.4758 it=""Eliminato gruppo universale di sicurezza"" en=""Security-enabled universal group deleted""/>
<events.4759 it=""Creato gruppo universale di distribuzione"" en=""Distribution universal group created""/>
<events.4760 it=""Modificato gruppo universale di distribuzione"" en=""Distribution universal group changed""/>
<events.4761 it=""Membro aggiunto a gruppo universale di distribuzione"" en=""Member added to a distribution universal group""/>
<events.4762 it=""Membro rimosso da gruppo universale di distribuzione"" en=""Member removed from a distribution universal group""/>
<events.4763 it=""Eliminato gruppo universale di distribuzione"" en=""Distribution universal group deleted""/>
<events.4764 it=""Modificato il tipo di un gruppo"" en=""Group type changed""/>
<events.4797 it=""Verifica di password vuota su un account"" en=""Query for a blank password on an account""/>
<glo.accscad.bl it=""Login fallito: credenziali scadute"" en=""Failed login: credentials expired""/>
<glo.acfallito.bl it=""Accesso fallito"" en=""Logon failed""/>
<glo.af.accfall.bl it=""Accesso fallito: account disabilitato"" en=""Logon failed: account disabled""/>
<glo.af.accountexpired.bl it=""Accesso fallito: account scaduto"" en=""Logon failed: account expired""/>
<glo.af.campwrich.bl it=""Accesso fallito: cambio password richiesto"" en=""Logon failed: password change required""/>
<glo.af.fuorior.bl it=""Accesso fallito: fuori orario"" en=""Logon failed: outside allowed hours""/>
<glo.af.invalidhour.bl it=""Accesso fallito: restrizione dell'account"" en=""Logon failed: account restriction""/>
<glo.af.invalidlogon.bl it=""Accesso fallito: accesso non valido"" en=""Logon failed: invalid logon""/>
<glo.af.nologonsession.bl it=""Accesso fallito: nessun server di accesso disponibile"" en=""Logon failed: no logon server available""/>
<glo.af.ornonsicr.bl it=""Accesso fallito: orologio non sincronizzato"" en=""Logon failed: clock out of sync""/>
<glo.af.pcnonaut.bl it=""Accesso fallito: computer non autorizzato"" en=""Logon failed: computer not allowed""/>
<glo.af.pwer.bl it=""Accesso fallito: password errata"" en=""Logon failed: wrong password""/>
<glo.af.pwscad.bl it=""Accesso fallito: password scaduta"" en=""Logon failed: password expired""/>
<glo.af.utbloc.bl it=""Accesso fallito: utente bloccato"" en=""Logon failed: user locked out""/>
<glo.af.utentscadut.bl it=""Accesso fallito: utente scaduto"" en=""Logon failed: user expired""/>
<glo.af.utnonaut.bl it=""Accesso fallito: tipo di accesso non autorizzato"" en=""Logon failed: logon type not allowed""/>
<glo.af.utscon.bl it=""Accesso fallito: utente sconosciuto"" en=""Logon failed: unknown user""/>
<glo.bugwind.bl it=""Login fallito: errore interno di Windows"" en=""Failed login: internal Windows error""/>
<glo.damaware.accfallito.bl it=""DameWare: accesso fallito"" en=""DameWare: logon failed""/>
<glo.damaware.accfile.bl it=""Accesso a file"" en=""File access""/>
<glo.damaware.discon.bl it=""DameWare: disconnessione"" en=""DameWare: disconnection""/>
<glo.dameware.accrem.bl it=""DameWare: accesso remoto"" en=""DameWare: remote access""/>
<glo.fuoritempoper.bl it=""Login fallito: fuori orario consentito"" en=""Failed login: outside allowed hours""/>
<glo.log.networpolfall it=""Criteri di rete: accesso negato"" en=""Network policy: access denied""/>
<glo.logf.bl it=""Login fallito: cambio password richiesto"" en=""Failed login: password change required""/>
<glo.login.aclabilitato it=""ACL dell'account amministratore impostata"" en=""Administrator account ACL set""/>
<glo.login.backup it=""Backup delle credenziali"" en=""Credential backup""/>
<glo.login.cambpw it=""Account utente modificato"" en=""User account changed""/>
<glo.login.dsrm it=""Tentativo di impostare la password DSRM"" en=""Attempt to set the DSRM password""/>
<glo.login.resetpw it=""Reimpostazione password"" en=""Password reset""/>
<glo.login.restore it=""Ripristino delle credenziali"" en=""Credential restore""/>
<glo.login.tentativopw it=""Tentativo di cambio password"" en=""Password change attempt""/>
<glo.login.utbloc it=""Utente bloccato"" en=""User locked out""/>
<glo.login.utenteabilitato it=""Utente abilitato"" en=""User enabled""/>
<glo.login.utentecreato it=""Utente creato"" en=""User created""/>
<glo.login.utentedisabilitato it=""Utente disabilitato"" en=""User disabled""/>
<glo.login.utenteeliminato it=""Utente eliminato"" en=""User deleted""/>
<glo.login.utentemodificato it=""Nome account modificato"" en=""Account name changed""/>
<glo.login.utsbloc it=""Utente sbloccato"" en=""User unlocked""/>
<glo.logoff.disconess.bl it=""Logoff: disconnessione"" en=""Logoff: sign out""/>
<glo.nomel.accanonimo.bl it=""Login: Testo in chiaro di rete"" en=""Login: Network cleartext""/>
<glo.nomel.avveseguib.bl it=""Login: Nuove credenziali"" en=""Login: New credentials""/>
<glo.nomel.blocscreens.bl it=""Screensaver avviato"" en=""Screen saver started""/>
<glo.nomel.blocutente.bl it=""Workstation bloccata"" en=""Workstation locked""/>
<glo.nomel.fileimport.bl it=""Log importato da file: "" en=""Log imported from file: ""/>
<glo.nomel.logaccfall.bl it=""Login: Accesso fallito"" en=""Login: Failed logon""/>
<glo.nomel.logservizio.bl it=""Login: Servizio"" en=""Login: Service""/>
<glo.nomel.sblocscreens.bl it=""Screensaver chiuso"" en=""Screen saver stopped""/>
<glo.nomel.sblocutente.bl it=""Login: Sblocco"" en=""Login: Unlock""/>
<glo.passwerr.bl it=""Login fallito: password errata"" en=""Failed login: wrong password""/>
<glo.pwscad.bl it=""Login fallito: password scaduta"" en=""Failed login: password expired""/>
<glo.restrizworkst.bl it=""Login fallito: workstation non consentita"" en=""Failed login: workstation not allowed""/>
<glo.utendisabil.bl it=""Login fallito: utente disabilitato"" en=""Failed login: user disabled""/>
<glo.utentblocc.bl it=""Login fallito: utente bloccato"" en=""Failed login: user locked out""/>
<glo.utsconosc.bl it=""Login fallito: utente sconosciuto"" en=""Failed login: unknown user""/>
<ideventi.305 it=""Stampa: evento 305"" en=""Print: event 305""/>
<ideventi.307 it=""Stampa completata"" en=""Print completed""/>
<ideventi.310 it=""Documento stampato"" en=""Document printed""/>
<log.1000 it=""Errore dell'applicazione"" en=""Application Error""/>
<log.1001 it=""Segnalazione errori di Windows"" en=""Windows Error Reporting""/>
<log.1002 it=""Applicazione bloccata"" en=""Application Hang""/>
<log.1074 it=""Arresto/riavvio"" en=""Shutdown/Restart""/>
<log.1102 it=""Registro di controllo cancellato"" en=""Audit Log Cleared""/>
<log.11707 it=""Prodotto installato"" en=""Product Installed""/>
<log.11724 it=""Prodotto rimosso"" en=""Product Removed""/>
<log.19 it=""Aggiornamento installato"" en=""Update Installed""/>
<log.20 it=""Aggiornamento non riuscito"" en=""Update Failed""/>
<log.41 it=""Kernel Power: riavvio imprevisto"" en=""Kernel Power: Unexpected Restart""/>
<log.4608 it=""Avvio di Windows"" en=""Windows is starting up""/>
<log.4609 it=""Arresto di Windows"" en=""Windows is shutting down""/>
<log.4616 it=""Ora di sistema modificata"" en=""System time changed""/>
<log.4624 it=""Login: Accesso"" en=""Login: Logon""/>
<log.4625 it=""Accesso fallito"" en=""Login: Failed""/>
<log.4634 it=""Logoff: Uscita"" en=""Logoff: Logoff""/>
<log.4647 it=""Logoff: disconnessione"" en=""Logoff: User""/>
<log.4648 it=""Accesso con credenziali esplicite"" en=""Login: Explicit Credentials""/>
<log.4688 it=""Avvio processo"" en=""Process Start""/>
<log.4689 it=""Fine processo"" en=""Process End""/>
<log.4697 it=""Servizio installato"" en=""Service installed""/>
<log.4719 it=""Criteri di controllo modificati"" en=""Audit Policy Changed""/>
<log.4720 it=""Utente creato"" en=""Account Created""/>
<log.4722 it=""Utente abilitato"" en=""Account Enabled""/>
<log.4723 it=""Tentativo di cambio password"" en=""Password Change""/>
<log.4724 it=""Reimpostazione password"" en=""Password Reset""/>
<log.4725 it=""Utente disabilitato"" en=""Account Disabled""/>
<log.4726 it=""Utente eliminato"" en=""Account Deleted""/>
<log.4738 it=""Account utente modificato"" en=""Account Changed""/>
<log.4740 it=""Utente bloccato"" en=""Account Locked""/>
<log.4767 it=""Utente sbloccato"" en=""Account Unlocked""/>
<log.4776 it=""Login: Ticket"" en=""Credential Validation""/>
<log.4778 it=""Sessione riconnessa"" en=""Session Reconnected""/>
<log.4779 it=""Sessione disconnessa"" en=""Session Disconnected""/>
<log.4800 it=""Workstation bloccata"" en=""Workstation Locked""/>
<log.4801 it=""Login: Sblocco"" en=""Workstation Unlocked""/>
<log.4825 it=""Accesso Desktop remoto negato"" en=""Remote Desktop access denied""/>
<log.4946 it=""Firewall: regola aggiunta"" en=""Firewall: rule added""/>
<log.4947 it=""Firewall: regola modificata"" en=""Firewall: rule changed""/>
<log.4948 it=""Firewall: regola eliminata"" en=""Firewall: rule deleted""/>
<log.4949 it=""Firewall: impostazioni predefinite ripristinate"" en=""Firewall: default settings restored""/>
<log.4950 it=""Firewall: impostazione modificata"" en=""Firewall: setting changed""/>
<log.4954 it=""Firewall: criteri di gruppo modificati"" en=""Firewall: group policy changed""/>
<log.4956 it=""Firewall: profilo attivo modificato"" en=""Firewall: active profile changed""/>
<log.4957 it=""Firewall: regola non applicata"" en=""Firewall: rule not applied""/>
<log.4958 it=""Firewall: regola non applicata per elementi non configurati"" en=""Firewall: rule not applied, items not configured""/>
<log.6005 it=""Registro eventi avviato"" en=""Event Log Started""/>
<log.6006 it=""Registro eventi arrestato"" en=""Event Log Stopped""/>
<log.6008 it=""Arresto imprevisto"" en=""Unexpected Shutdown""/>
<log.6416 it=""Dispositivo collegato"" en=""Device Connected""/>
<log.A000 it=""Evento A000"" en=""Event A000""/>
<log.A601 it=""Evento A601"" en=""Event A601""/>
<log.A602 it=""Evento A602"" en=""Event A602""/>
<log.A603 it=""Evento A603"" en=""Event A603""/>
<log.A604 it=""Evento A604"" en=""Event A604""/>
<log.A605 it=""Evento A605"" en=""Event A605""/>
<log.A606 it=""Evento A606"" en=""Event A606""/>
<log.A607 it=""Evento A607"" en=""Event A607""/>
<log.A608 it=""Evento A608"" en=""Event A608""/>
<log.A609 it=""Evento A609"" en=""Event A609""/>
<log.A610 it=""Evento A610"" en=""Event A610""/>
<log.A611 it=""Evento A611"" en=""Event A611""/>
<log.A612 it=""Evento A612"" en=""Event A612""/>
<log.A613 it=""Evento A613"" en=""Event A613""/>
<log.A614 it=""Evento A614"" en=""Event A614""/>
<log.A615 it=""Evento A615"" en=""Event A615""/>
<log.A616 it=""Evento A616"" en=""Event A616""/>
<log.A618 it=""Evento A618"" en=""Event A618""/>
<log.A619 it=""Evento A619"" en=""Event A619""/>
<log.AV1001 it=""Defender: scansione completata"" en=""Defender: scan completed""/>
<log.AV1005 it=""Defender: errore durante la scansione"" en=""Defender: error during scan""/>
<log.AV1006 it=""Defender: possibile malware rilevato"" en=""Defender: possible malware detected""/>
<log.AV1009 it=""Defender: scansione fallita"" en=""Defender: scan failed""/>
<log.AV1116 it=""Defender: minaccia rilevata"" en=""Defender: threat detected""/>
<log.AV1117 it=""Defender: azione su minaccia"" en=""Defender: action taken on threat""/>
<log.AV2002 it=""Defender: aggiornamento definizioni fallito"" en=""Defender: definition update failed""/>
<log.F000 it=""Evento F000"" en=""Event F000""/>
<log.F601 it=""Evento F601"" en=""Event F601""/>
<log.F602 it=""Evento F602"" en=""Event F602""/>
<log.F603 it=""Evento F603"" en=""Event F603""/>
<log.F604 it=""Evento F604"" en=""Event F604""/>
<log.F605 it=""Evento F605"" en=""Event F605""/>
<log.F606 it=""Evento F606"" en=""Event F606""/>
<log.F607 it=""Evento F607"" en=""Event F607""/>
<log.F608 it=""Evento F608"" en=""Event F608""/>
<log.F609 it=""Evento F609"" en=""Event F609""/>
<log.F610 it=""Evento F610"" en=""Event F610""/>
<log.F611 it=""Evento F611"" en=""Event F611""/>
<log.F612 it=""Evento F612"" en=""Event F612""/>
<log.F613 it=""Evento F613"" en=""Event F613""/>
<log.F614 it=""Evento F614"" en=""Event F614""/>
<log.F615 it=""Evento F615"" en=""Event F615""/>
<log.F616 it=""Evento F616"" en=""Event F616""/>
<log.F618 it=""Evento F618"" en=""Event F618""/>
<log.F619 it=""Evento F619"" en=""Event F619""/>
<main.logoff.acremoto it=""Logoff: Remoto"" en=""Logoff: Remote""/>
<main.logoff.acutente it=""Logoff: Interattivo"" en=""Logoff: Interactive""/>
<main.logoff.rete it=""Logoff: Rete"" en=""Logoff: Network""/>
<main.logoff.unlock it=""Logoff: Sblocco"" en=""Logoff: Unlock""/>
<main.nomel.acremoto.bl it=""Login: Remoto"" en=""Login: Remote""/>
<main.nomel.acutente.bl it=""Login: Interattivo"" en=""Login: Interactive""/>
<main.nomel.logcondiv.bl it=""Accesso a cartella condivisa"" en=""Shared folder access""/>
<main.nomel.rete.bl it=""Login: Rete"" en=""Login: Network""/>
<main.nomel.vncaccesso.bl it=""VNC: accesso"" en=""VNC: access""/>
<motivo.errore.2307 it=""Account bloccato"" en=""Account locked out""/>
<motivo.errore.2312 it=""Utente non autorizzato ad accedere a questo computer"" en=""User not allowed to log on at this computer""/>
<motivo.errore.2313 it=""Nome utente sconosciuto o password errata"" en=""Unknown user name or bad password""/>
<motivo.errore.2314 it=""SID di dominio incoerente"" en=""Domain SID inconsistent""/>
<motivo.errore.2316 it=""Motivo errore %%2316"" en=""Failure reason %%2316""/>
<motivo.errore.2317 it=""Motivo errore %%2317"" en=""Failure reason %%2317""/>
<motivo.errore.2318 it=""Motivo errore %%2318"" en=""Failure reason %%2318""/>
<motivo.errore.2319 it=""Motivo errore %%2319"" en=""Failure reason %%2319""/>
<motivo.errore.2320 it=""Motivo errore %%2320"" en=""Failure reason %%2320""/>
<motivo.errore.2321 it=""Motivo errore %%2321"" en=""Failure reason %%2321""/>
<proc.fail.10 it=""Remoto"" en=""Remote""/>
<proc.fail.11 it=""Interattivo da cache"" en=""Cached interactive""/>
<proc.fail.2 it=""Interattivo"" en=""Interactive""/>
<proc.fail.3 it=""Rete"" en=""Network""/>
<proc.fail.4 it=""Batch"" en=""Batch""/>
<proc.fail.5 it=""Servizio"" en=""Service""/>
<proc.fail.7 it=""Sblocco"" en=""Unlock""/>
<proc.fail.8 it=""Testo in chiaro di rete"" en=""Network cleartext""/>
<proc.fail.9 it=""Nuove credenziali"" en=""New credentials""/>
<rt.errore.apply it=""Errore nell'applicare l'aggiornamento: "" en=""Error applying the update: ""/>
<rt.errore.download it=""Errore nello scaricare l'aggiornamento: "" en=""Error downloading the update: ""/>
<rt.errore.logontype it=""Errore nel leggere il tipo di accesso: "" en=""Error reading the logon type: ""/>
<rt.errore.parsing it=""Errore nel leggere l'evento: "" en=""Error parsing the event: ""/>
<rt.errore.recupero it=""Errore nel recuperare i dati dell'evento: "" en=""Error retrieving the event data: ""/>
<rt.errore.update it=""Errore nel controllo aggiornamenti: "" en=""Error checking for updates: ""/>
<rt.errore.utente it=""Errore nel leggere l'utente dell'evento: "" en=""Error reading the event user: ""/>
<rt.update.download it=""Aggiornamento scaricato"" en=""Update downloaded""/>
<rt.update.no it=""Nessun aggiornamento disponibile"" en=""No update available""/>
<rt.update.versione it=""Aggiornamento disponibile, versione "" en=""Update available, version ""/>
<system.nodescription it=""Descrizione evento non disponibile: "" en=""Event description not available: ""/>
<taskextra.autolog.impcaricareinfohardware it=""Impossibile caricare le informazioni hardware di "" en=""Cannot load the hardware information of ""/>
<taskextra.autolog.impcaricareinfomacchine it=""Impossibile caricare le informazioni della macchina "" en=""Cannot load the information of machine ""/>
<taskmachine.acccache it=""Login: Interattivo da cache"" en=""Login: Cached interactive""/>
<taskmachine.autolog.scanfallito it=""Scansione fallita su "" en=""Scan failed on ""/>
<taskmachine.autolog.scanhardwarefallito it=""Scansione hardware fallita su "" en=""Hardware scan failed on ""/>
<taskmachine.chisuratask it=""Chiusura task su "" en=""Task closed on ""/>
<taskmachine.errorda it=""Errore da "" en=""Error from ""/>
<taskmachine.finetask it=""Fine task su "" en=""Task finished on ""/>
<tasktv.alle it="" alle "" en="" to ""/>
<tasktv.dalle it="" dalle "" en="" from ""/>
<tasktv.scrivilogex.errore it=""Errore nella scrittura del log remoto: "" en=""Error writing the remote log: ""/>
<tasktv.sessioneunivoca it=""Sessione univoca:"" en=""Unique session:""/>
<tasktv.teamviewer.server it=""TeamViewer server: "" en=""TeamViewer server: ""/>
<tasktv.teamviewer.utente it="" utente: "" en="" user: ""/>"
End Class
