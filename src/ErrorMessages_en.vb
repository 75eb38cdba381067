Module ErrorMessages_en

    ''' <summary>
    ''' Short message per code, keyed by the integer result code. The keys are sparse: 9, 15, 27 to
    ''' 29 and 100 to 199, for example, are never added. A lookup by an arbitrary code therefore
    ''' needs TryGetValue or ContainsKey, because the indexer throws KeyNotFoundException on a
    ''' missing key.
    ''' </summary>
    Public ErrorMessageMap As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Longer explanation per code. Its keys are a subset of the short-message keys, so a code with
    ''' a description always has a message too, while codes such as 1, 3 or 6 have a message and no
    ''' description.
    ''' </summary>
    Public ErrorDescMap As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Fills both tables through Dictionary.Add, which throws ArgumentException when a key is
    ''' already present. The tables are module-level and never cleared here, so a second call fails
    ''' on the first entry, code 0; init has to run exactly once before any lookup.
    ''' </summary>
    Sub init()
        ' Code 0 is the success result, so a zero code maps to a message rather than to a missing
        ' key.
        ErrorMessageMap.Add(0, "Success.")
        ErrorMessageMap.Add(1, "Invalid session. Please check your internet connection.")
        ErrorMessageMap.Add(2, "Missing parameters.")
        ' Visual Basic string literals have no escape sequences, so "\n\n" here is stored as four
        ' characters (backslash, n, backslash, n), not as line breaks. Turning them into real line
        ' breaks is up to the code that displays the text.
        ErrorDescMap.Add(2, "Usually, this error is the result of an outdated version of the program or a poor internet connection quality.\n\nPlease retry at first. If also an update of the software will not help, please contact the support team of your selnemex provider.")
        ErrorMessageMap.Add(3, "Wrong protocol. Use a https:// connection for selnemex (SSL) in your configuration.")
        ErrorMessageMap.Add(4, "Outdated selnemex software!")
        ErrorDescMap.Add(4, "Please update your installation with the most recent version from your selnemex provider. Unfortunately, this version is no longer working.")
        ErrorMessageMap.Add(5, "Your selnemex provider does not support the selnemex provider lookup service.")
        ErrorDescMap.Add(5, "Please choose your selnemex provider and supply your selnemex username instead of the earlier provided e-mail address in order to log in the old way. In many cases the username is identical to the e-mail address.")
        ' The ten-minute period here is only wording, like the 500-recipient limit of code 12 and
        ' the ten resets per hour of code 54. Nothing in this module counts or enforces these
        ' numbers.
        ErrorMessageMap.Add(6, "The account was locked due to possible misuse. Please try again in 10 minutes.")
        ErrorMessageMap.Add(7, "Please unlock this device now.")
        ErrorDescMap.Add(7, "A text message has been sent to your mobile device. Open the link it contains to unlock this device.")
        ErrorMessageMap.Add(8, "At least one of the given recipients does not have a selnemex account.")
        ErrorMessageMap.Add(10, "Invalid login or password.")
        ErrorDescMap.Add(10, "Please note that the password is case sensitive.\n\nTo change this information, open the configuration dialogue of your selnemex software and enter the correct information.")
        ErrorMessageMap.Add(11, "Invalid identity file.")
        ErrorDescMap.Add(11, "This error is generally caused by changing computer hardware. To solve the problem, delete the current identity file and/or request your identity file again (configuration dialogue).")
        ErrorMessageMap.Add(12, "Maximum 500 recipients allowed per operation.")
        ErrorMessageMap.Add(13, "The monthly transaction limit was reached.")
        ErrorDescMap.Add(13, "Please contact your selnemex provider to increase this limit.")
        ErrorMessageMap.Add(14, "The monthly transaction limit for free transactions was reached.")
        ErrorDescMap.Add(14, "In order to send more selnemex messages, you need to upgrade to a regimail professional account. You can find this option in your web portal.")
        ErrorMessageMap.Add(16, "Invalid session file.")
        ErrorMessageMap.Add(17, "Invalid e-mail address for communication and notifications.")
        ErrorDescMap.Add(17, "The e-mail address, given as sender and reply address and for provider notifications, must be one of the addresses you've registered in your selnemex account. Please check your chosen sender address or the selnemex client settings.")
        ErrorMessageMap.Add(18, "Invalid login with old password.")
        ErrorDescMap.Add(18, "You tried to login with your old password. But it was changed in the meantime. Please configure this software to use the new password.")
        ErrorMessageMap.Add(19, "The given user is not yet a selnemex user.")
        ErrorDescMap.Add(19, "The email address you provided is not yet a selnemex user. You may want to invite him to selnemex first?")
        ErrorMessageMap.Add(20, "Sorry, but this transaction can not be opened.")
        ' Carries the <emails> and <provider> placeholders, which stay in the stored text
        ' alongside the literal backslash-n sequences. The caller must substitute both kinds
        ' before display.
        ErrorDescMap.Add(20, "The reason may be:\n\n- you are not the desired recipient\n- your e-mail address is not configured for selnemex\n\nTo open this message, one of the following e-mail addresses must be yours:\n<emails>\n\nYou need to register this e-mail address at your selnemex provider (<provider>).")
        ErrorMessageMap.Add(21, "Sorry, but this transaction can not be opened. The sender of this transaction stated, that the recipient needs to be authenticated.")
        ErrorDescMap.Add(21, "Your authentication level is not sufficient. Please visit your portal and start authentication. If you can not find this option, please contact your selnemex provider support.")
        ErrorMessageMap.Add(22, "The message gets not opened, because you decided that the senders authentication level is not sufficient.")
        ErrorDescMap.Add(22, "You can change this option in your web menu.")
        ErrorMessageMap.Add(23, "The clearing service will not deliver this message key because of invalid sender information.")
        ErrorDescMap.Add(23, "Please notify the sender and ask him to send the message again.")
        ErrorMessageMap.Add(24, "The clearing service can not deliver the key, since the sender (or his selnemex provider) prohibited delivery through clearing roaming.")
        ErrorDescMap.Add(24, "Please notify the sender and ask him to deliver the message in a way that you allowed to open.")
        ErrorMessageMap.Add(25, "Sorry, but this transaction can not be opened, because you are not the desired recipient.")
        ' The explanation for code 25 is the same text as for code 20, but the two are stored
        ' separately. A change to one wording does not carry over to the other, so both entries
        ' have to be edited together.
        ErrorDescMap.Add(25, "The reason may be:\n\n- you are not the desired recipient\n- your e-mail address is not configured for selnemex\n\nTo open this message, one of the following e-mail addresses must be yours:\n<emails>\n\nYou need to register this e-mail address at your selnemex provider (<provider>).")
        ErrorMessageMap.Add(26, "You are not allowed to upload.")
        ErrorDescMap.Add(26, "The permission to upload the RGF file must be enabled by the selnemex provider (e.g. for regipay plus).")
        ErrorMessageMap.Add(30, "The identity file cannot be delivered. Please note that you need to be authenticated.")
        ErrorMessageMap.Add(40, "Your regimail professional membership has expired.")
        ErrorDescMap.Add(40, "To be able to create new selnemex messages, you need to apply to the premium membership in your portal. As a standard member, you can always open and read selnemex messages free of charge.")
        ErrorMessageMap.Add(42, "Your unlock code is not valid for this identity file!")
        ErrorDescMap.Add(42, "The unlock code must be entered exactly the same way you received it. Please note that it is case sensitive.")
        ErrorMessageMap.Add(43, "You are not allowed to post regibill transactions.")
        ErrorDescMap.Add(43, "Please contact your selnemex provider to unlock this feature.")
        ErrorMessageMap.Add(44, "You are not allowed to post regipay transactions.")
        ErrorDescMap.Add(44, "Please contact your selnemex provider to unlock this feature.")
        ' The <email> placeholder sits inside the short message rather than the explanation, so
        ' for this code the message itself needs substitution before it is shown.
        ErrorMessageMap.Add(45, "One of the recipients e-mail addresses is blocked by your regipay exclusion filter list.\nAffected address or document: <email>")
        ErrorDescMap.Add(45, "You can define a blocking list of domains in your selnemex provider portal to prevent regipay deliveries to them. The affected transaction is addressed to one of the given domains. Please change the recipient address to comply with these rules.")
        ErrorMessageMap.Add(46, "You are not allowed to create your own regiboxes.")
        ErrorDescMap.Add(46, "Please login to your selnemex provider web portal and order the regibox feature. If you can not find this option, please contact your selnemex provider support.")
        ' Only a message is added for codes 47 to 49, so a lookup of their explanations finds no
        ' key.
        ErrorMessageMap.Add(47, "The regibox owner of <boxname> exceeds their size limit.")
        ErrorMessageMap.Add(48, "The regibox could not be found.")
        ErrorMessageMap.Add(49, "Maximum reached or exceeded.")
        ErrorMessageMap.Add(52, "A problem occurred while securely accessing the internet (SSL/TLS handshake failed).")
        ErrorDescMap.Add(52, "Please report this error with this text to your network administrator. In most cases, a very restrictive proxy server is the reason for this problem. Please make sure that this PC is able to access all relevant internet destinations. This also includes certificate revocation lists (CRL) of SSL certificates! More information: http://www.provider.example/checkWhitelist.php")
        ErrorMessageMap.Add(53, "Your selnemex provider currently has regibox in maintenance mode. Please try again later.")
        ErrorMessageMap.Add(54, "It is not possible to reset your password more than 10 times per hour. Please wait at least 1 hour before trying again.")
        ErrorMessageMap.Add(55, "The selnemex Provider Lookup Service (PLS) was not able to determine your assignment to a selnemex provider.")
        ErrorDescMap.Add(55, "Please use the upcoming dialogue for configuration. There you need to enter the selnemex username instead of the e-mail address.")
        ErrorMessageMap.Add(56, "Your selnemex provider is currently in maintenance mode. Please try it later.")
        ErrorMessageMap.Add(57, "The selnemex Clearing Service is currently in maintenance mode. Please try it later.")
        ErrorMessageMap.Add(58, "Internet connection problem.")
        ErrorDescMap.Add(58, "Please check your firewall-, proxy- and internet connection settings.\n\nIf you are using a proxy with authentication, please enter the needed values in your selnemex software configuration.")
        ErrorMessageMap.Add(59, "Internal Protocol Error.")
        ErrorDescMap.Add(59, "In many cases, this error is caused by missing proxy server information. Please check, if you need a proxy server to access the internet. If so, please enter this information in the corresponding selnemex dialogues.\nPlease make sure you are using the latest version of the program and your Internet connection is working.")
        ErrorMessageMap.Add(60, "File not found: <file>")
        ErrorMessageMap.Add(61, "No decrypted selnemex file available.")
        ErrorMessageMap.Add(62, "Header information not found.")
        ErrorDescMap.Add(62, "The given file does not seem to be a selnemex file.")
        ErrorMessageMap.Add(63, "FileID not allowed.")
        ErrorMessageMap.Add(64, "Missing parameter. Please ensure, that you use the newest program version.")
        ErrorMessageMap.Add(65, "Can not open the identity file.")
        ErrorMessageMap.Add(66, "You need to be connected to a selnemex provider for this function.")
        ErrorMessageMap.Add(67, "Please compose a selnemex file at first.")
        ErrorMessageMap.Add(68, "The program runs out of memory. Please consider sending smaller attachments.")
        ErrorMessageMap.Add(69, "A file can not be opened. Please check your paths and user rights.")
        ErrorMessageMap.Add(70, "Sorry, but the program can not access the user home directory. Please check your rights.")
        ErrorMessageMap.Add(71, "Wrong parameter length. Please ensure, that you use the newest program version.")
        ErrorMessageMap.Add(72, "One or more e-mail addresses are not valid.")
        ErrorMessageMap.Add(73, "Error while copying to the destination path. Please check your rights.")
        ErrorMessageMap.Add(74, "There is no valid regibill information in this document.")
        ErrorDescMap.Add(74, "It does not seem to be a regibill file.")
        ErrorMessageMap.Add(75, "Missing selnemex system dependencies (check needed .dll / .so). Please re-install the software.")
        ErrorMessageMap.Add(76, "You need to be connected using a sufficiently authenticated account (using your individual identity file).")
        ErrorMessageMap.Add(77, "Invalid parameter.")
        ErrorDescMap.Add(77, "Maybe a entered value is invalid or another data is wrong (maybe something like reminder settings etc.).")
        ErrorMessageMap.Add(78, "The given file is already a regibill file.")
        ErrorDescMap.Add(78, "You can not make a document a regibill document, if it is already a registered regibill document.")
        ErrorMessageMap.Add(79, "Only one recipient allowed for each message.")
        ErrorMessageMap.Add(80, "This message uses a compression or encryption algorithm that is not supported by your selnemex client.")
        ErrorDescMap.Add(80, "Please update your selnemex software to the most recent version.")
        ErrorMessageMap.Add(81, "The selnemex provider signature is missing or invalid.")
        ErrorMessageMap.Add(82, "The selnemex provider response signature is invalid.")
        ErrorMessageMap.Add(83, "The file '<file>' can not get opened or displayed. Access to external storage has been denied.")
        ErrorMessageMap.Add(84, "The PDF document '<file>' could not be processed.")
        ErrorMessageMap.Add(85, "Sorry, but the program can not write the path '<path>'. Please check your permissions.")
        ' Codes 86 to 95 are never added, so the numbering jumps from 85 to 96. A new code can go
        ' into such a gap only if its key is not used anywhere else in init, since a duplicate Add
        ' throws.
        ErrorMessageMap.Add(96, "Overflow.")
        ErrorMessageMap.Add(97, "Your selnemex provider does not support this function. Please contact your selnemex provider support to find out if this feature will get supported in the future.")
        ErrorMessageMap.Add(98, "User aborted.")
        ErrorMessageMap.Add(99, "Sorry, but an internal server error occurred Please contact your corresponding program support.")
        ' The explanation for code 99 is nothing but the <details> placeholder. Unless that
        ' placeholder is replaced, the description adds no information beyond the message.
        ErrorDescMap.Add(99, "<details>")

        ' Codes from 200 upward concern certificates, phone-based unlock codes and permissions.
        ' None of them has an explanation entry, so only the short message exists for this whole
        ' group.
        ErrorMessageMap.Add(200, "Invalid or not readable certificate.")
        ErrorMessageMap.Add(201, "The e-mail address of your certificate is not congruent with your selnemex user data.")
        ErrorMessageMap.Add(202, "The name information of your certificate is not congruent with the data in your selnemex account.")
        ErrorMessageMap.Add(203, "In order to authenticate you, your mobile phone number needs to be entered at your selnemex account data.")
        ErrorMessageMap.Add(204, "We were not able to send you your unlock code via SMS.")
        ErrorMessageMap.Add(205, "Your selnemex provider does not support this authentication method.")
        ErrorMessageMap.Add(206, "You do not have enough permissions to complete this operation.")

        ErrorMessageMap.Add(301, "You already are a member of this regibox under the name '<boxname>'.")
        ErrorMessageMap.Add(302, "You already have a file or folder named '<name>'. Please choose an alternative regibox name or rename the existing file.")
        ErrorMessageMap.Add(303, "This user is the owner of this regibox and cannot be invited.")
        ' The doubled backslash stays as two backslash characters, and the doubled quote is Visual
        ' Basic's escape for one quote mark. The displayed list therefore reads /?\\<>:*|" with
        ' both backslashes present.
        ErrorMessageMap.Add(304, "The file name '<name>' is invalid. It will therefore be ignored. Avoid special characters (/?\\<>:*|"") and 'lptN', 'comN', 'con', 'nul' or 'prn'.")
        ErrorMessageMap.Add(305, "You already accepted an invitation to this regibox.")
        ErrorMessageMap.Add(306, "You already have a regibox named '<boxname>'. Please choose an alternative regibox name.")
        ' The <error> placeholder follows a literal backslash-n, so the inserted text starts on a
        ' new line only if the displaying code converts that sequence.
        ErrorMessageMap.Add(307, "There has been a database error. It is:\n<error>")
        ErrorMessageMap.Add(308, "Cannot open database '<db>'")
        ErrorMessageMap.Add(309, "Failed to send message. Error message:\n\n<error>.")

        ErrorMessageMap.Add(310, "The configuration is invalid due to hardware changes or an update.")
        ' Codes 311 and 312 hold the plain status words Online and Offline in the same code space
        ' as the errors. A key found in this table does not by itself mean a failure occurred.
        ErrorMessageMap.Add(311, "Online.")
        ErrorMessageMap.Add(312, "Offline.")
        ErrorMessageMap.Add(313, "Your changes to the file '<file>' have overwritten the changes made by '<author>' on <date>.")
        ErrorMessageMap.Add(314, "You do not have write permissions to this regibox, but just added or modified a file named '<name>'. These changes will not be uploaded! They will also be overwritten when updates for a file by that name are downloaded. Please store this file or these changes somewhere else outside of this regibox.")
        ErrorMessageMap.Add(315, "The database does not indicate whether another REGIBOX instance is running. Check running processes.")
        ErrorMessageMap.Add(317, "There is already a regibox instance running on this database.")
        ErrorMessageMap.Add(318, "The latest version of the file '<file>' seems to be corrupt. It has been set 'Local off' to prevent further download attempts. You might want to ask the author to update the file in order to get a new version.")
        ErrorMessageMap.Add(319, "The regibox '<boxname>' has been removed because the user credentials were invalid. This happens when a user is removed.")

        ' Carries four placeholders, including the two version strings and <providerUrl>. All are
        ' inserted as plain text, so any version comparison has to happen before the message is
        ' built.
        ErrorMessageMap.Add(320, "The selnemex provider hosting the regibox '<boxname>' is at version '<providerVersion>'. Unfortunately this regibox client is only compatible with provider version '<minProviderVersion>' or above. You may want to contact the administrator at '<providerUrl>' about updating their installation.")
        ErrorMessageMap.Add(321, "Failed inviting <email>.")

        ErrorMessageMap.Add(322, "The folder for regibox '<boxname>' has been removed. Therefore synchronisation of this regibox will be stopped.")
        ErrorMessageMap.Add(323, "Do not try port 465 as libcurl may hang up.")
        ErrorMessageMap.Add(324, "The file '<file>' already exists cannot not be overwritten.")
        ErrorMessageMap.Add(325, "The current instance state is invalid for this call.")
        ErrorMessageMap.Add(326, "The given uid is invalid.")
        ErrorMessageMap.Add(327, "The given path is a folder.")
        ErrorMessageMap.Add(328, "The file name '<file>' is invalid. Please choose another name. Avoid special characters (/?\\<>:*|"") and 'lptN', 'comN', 'con', 'nul' or 'prn'.")
        ErrorMessageMap.Add(329, "The given role id is invalid.")
        ErrorMessageMap.Add(330, "The box has not been posted and cannot be unsubscribed.")
        ErrorMessageMap.Add(331, "Without an active regibox account, you can only use a maximum of one regibox at a time. You would have to remove the existing regibox from your regiboxes list to accept this invitation (Edit regibox -> Drop membership).")
        ErrorMessageMap.Add(332, "This regibox invitation is invalid.")
        ErrorMessageMap.Add(333, "The regibox '<boxname>' has been corrupted.")
        ' The only explanation in the 300 range. Like the one for code 99, it is stored without
        ' placeholders, so it can be shown as it stands.
        ErrorDescMap.Add(333, "This most likely happened sometime in the past. No more file changes will be accepted in this box. Please create a new box in its place instead.")
        ErrorMessageMap.Add(334, "The folder '<file>' has been removed.")
        ErrorMessageMap.Add(335, "The folder '<file>' is not empty.")

        ' Code 999 is an ordinary key like any other. Nothing in this module maps unknown codes to
        ' it, so falling back to this text for a code missing from the table is left to the
        ' caller.
        ErrorMessageMap.Add(999, "Error code not defined.")
        ErrorDescMap.Add(999, "Sadly, there is no more detailed information about the reason for this error. Please check, if you entered all information. If the error still occurs, please contact the support of your selnemex provider.")

    End Sub

End Module
