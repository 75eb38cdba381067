Module ErrorMessages_fr
    ' NOTE: If you change something here, you also need to update the error_msgs (i.e. selnemex_client.vb and regifyclient.c for osx addin)
    '       to be compatible with future versions of selnemex client library!
    Public ErrorMessageMap As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Both maps are created at declaration, so they exist but are empty before init runs; reading
    ''' any code then, or later reading a code with no entry, makes the indexer throw
    ''' KeyNotFoundException, while TryGetValue or ContainsKey just report the absence.
    ''' </summary>
    Public ErrorDescMap As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Fills both maps in one pass using Add, which throws ArgumentException for a key already
    ''' present, so init can succeed only once per process: a second call fails at code 0 before
    ''' changing anything. A new code needs one Add on ErrorMessageMap and, if a longer explanation
    ''' is wanted, one Add on ErrorDescMap with the same integer key.
    ''' </summary>
    Public Sub init()
        ' Code 0 is the success result, so the message map covers the non-error outcome as well as
        ' failures.
        ErrorMessageMap.Add(0, "Succès.")
        ErrorMessageMap.Add(1, "Session invalide. Veuillez vérifier votre connexion Internet.")
        ErrorMessageMap.Add(2, "Paramètres manquants.")
        ' VB string literals do not process backslash escapes, so each \n here is stored as two
        ' characters, a backslash followed by n, not as a line break; the same holds for every
        ' literal in this module, and any line break has to come from the code that displays the
        ' text.
        ErrorDescMap.Add(2, "Habituellement cette erreur est le résultat d'une version de programme obsolete, ou d'une faible qualité de connexion Internet.\n\nVeuillez réessayer une nouvelle fois. Si la mise à jour du logiciel n'apporte pas de solution, veuillez contacter l'équipe support de votre fournisseur selnemex.")
        ErrorMessageMap.Add(3, "Protocole invalide. Utilisez une connexion https:// SSL dans votre configuration.")
        ErrorMessageMap.Add(4, "Ancienne version de client selnemex!")
        ErrorDescMap.Add(4, "Veuillez mettre votre installation à jour. Vous pouvez obtenir la version la plus récente de l'installation de votre fournisseur selnemex. Malheureusement cette version n'est plus fonctionnelle.")
        ErrorMessageMap.Add(5, "Votre fournisseur selnemex ne prend pas en charge le service de recherche de fournisseur selnemex.")
        ErrorDescMap.Add(5, "Veuillez sélectionner votre fournisseur selnemex et fournir votre identifiant selnemex au lieu de l'e-mail fournie précédemment pour pouvoire se logger à l'ancienne. Souvent, le nom d'utilisateur est identique à l'adresse e-mail.")
        ErrorMessageMap.Add(6, "Le compte a été suspendu en cas de suspicion d'abus.")
        ErrorMessageMap.Add(7, "Veuillez déverrouiller cet appareil maintenant.")
        ErrorDescMap.Add(7, "Un SMS a été envoyé à votre appareil mobile. Ouvrez le lien qu'il contient pour déverrouiller cet appareil.")
        ErrorMessageMap.Add(8, "Au moins un des destinataires n'a pas de compte selnemex.")
        ' Code 9 is skipped, the first of many gaps (15, 27 to 29, 86 to 95 and more); a missing
        ' number has no entry in either map, so callers cannot assume that every integer below 999
        ' resolves.
        ErrorMessageMap.Add(10, "Identifiant ou mot de passe invalide.")
        ErrorDescMap.Add(10, "Veuillez également tenir compte des miniscules et majuscules.\n\nPour mofidier cette information, ouvrez la boite de dialogue de la configuration de votre logiciel selnemex et saisissez la bonne information.")
        ErrorMessageMap.Add(11, "Fiche d'identité invalide.")
        ErrorDescMap.Add(11, "Cette erreur est généralement le résultat d'une modification de matériel informatique. Pour résoudre ce problème, supprimez la fiche d'identité actuelle et/ou demandez une nouvelel fiche d'identité (boite de dialogue de la configuration).")
        ' The 500-recipient limit exists here only as message text; nothing in this module counts
        ' recipients or enforces it.
        ErrorMessageMap.Add(12, "500 destinataires maximum autorisés par opération.")
        ErrorMessageMap.Add(13, "La limite de transactions mensuelles a été atteinte.")
        ErrorDescMap.Add(13, "Veuillez contacter votre fournisseur selnemex pour augmenter  cette limite.")
        ErrorMessageMap.Add(14, "La limite mensuelle de transactions gratuites a été atteinte.")
        ErrorDescMap.Add(14, "Afin de pouvoir expédier davantage de messages selnemex, vous devez passer à un compte regimail professional. Vous pouvez trouver cette option sur votre portail.")
        ' Code 15 has no entry, so the numbering jumps from 14 to 16.
        ErrorMessageMap.Add(16, "Fichier de session invalide.")
        ErrorMessageMap.Add(17, "L'adresse e-mail est non valide pour la communication et les notifications.")
        ErrorDescMap.Add(17, "L'adresse e-mail fournie pour l'envoi, la réponse et les notifications doit être l'une des adresses que vous avez associé à votre compte selnemex. Veuillez vérifier l'adresse email utilisée ou les paramètres du client selnemex.")
        ErrorMessageMap.Add(18, "Mot de passe ancien non valide.")
        ErrorDescMap.Add(18, "Vous avez essayé de vous connecter avec votre ancien mot de passe. Mais il a été changé dans l'intervalle. Veuillez configurer ce logiciel pour utiliser le nouveau mot de passe.")
        ErrorMessageMap.Add(19, "L'utilisateur donné n'est pas encore un utilisateur selnemex.")
        ErrorDescMap.Add(19, "L'adresse électronique que vous avez fournie n'est pas encore un utilisateur de selnemex. Vous voudrez peut-être l'inviter à selnemex d'abord ?")
        ErrorMessageMap.Add(20, "Désolé, cette transaction ne peut être ouverte.")
        ' This description carries two tokens, <emails> and <provider>, and its text is identical
        ' to the description for code 25; the two are separate literals, so editing one leaves the
        ' other unchanged.
        ErrorDescMap.Add(20, "La raison est que:\n\n- vous n'êtes pas le bon destinataire\n- votre adresse e-mail n'est pas configurée pour selnemex\n\nPour ouvrir ce message, une des adresses e-mail suivantes doit vous appartenir:\n<emails>\n\nVous devez enregistrer cette adresse e-mail auprès de votre fournisseur selnemex (<provider>).")
        ErrorMessageMap.Add(21, "Désolé, mais cette transaction ne peut être ouverte. Son expéditeur à décidé que le destinataire devait être authentifié. Votre niveau d'habilitation est insuffisant.")
        ErrorDescMap.Add(21, "Votre niveau d'authentification est insuffisant. Veuillez lancer la procédure d'authentification à partir du votre portail web. Veuillez contacter le support technique si la cette option est non disponible.")
        ErrorMessageMap.Add(22, "Le message n'a pu être ouvert, car vous avez décidé que le niveau d'habilitation de l'expéditeur est insuffisant.")
        ErrorDescMap.Add(22, "Vous pouvez modifier cette option dans votre menu Web.")
        ' Codes 23 and 24 both describe a key that the clearing service refuses to release, each
        ' with a description telling the user to contact the sender.
        ErrorMessageMap.Add(23, "Le service de compensation a détecté des informations incorrectes de l'expéditeur et ne délivre pas la clé pour ce message.")
        ErrorDescMap.Add(23, "Veuillez avertir l'expéditeur et lui demandez de réexpédier le message.")
        ErrorMessageMap.Add(24, "Le service de compensation ne peut pas délivrer la clé, car l 'expéditeur (ou son fournisseur selnemex), à interdit l'expédition au travers d'une compensation par roaming.")
        ErrorDescMap.Add(24, "Veuillez avertir l'expéditeur et lui demandez d'expédier le message de manière à ce que vous puissiez l'ouvrir.")
        ErrorMessageMap.Add(25, "Désolé, mais cette transaction ne peut-être ouverte, car vous n'êtes pas le bon destinataire.")
        ErrorDescMap.Add(25, "La raison est que:\n\n- vous n'êtes pas le bon destinataire\n- votre adresse e-mail n'est pas configurée pour selnemex\n\nPour ouvrir ce message, une des adresses e-mail suivantes doit vous appartenir:\n<emails>\n\nVous devez enregistrer cette adresse e-mail auprès de votre fournisseur selnemex (<provider>).")
        ErrorMessageMap.Add(26, "Le téléchargement ne vous est pas autorisé.")
        ErrorDescMap.Add(26, "La permission de télécharger le fichier RGF doit être activée par le fournisseur selnemex (par exemple pour regipay plus).")
        ' The jump from 26 to 30 leaves codes 27 to 29 without any text.
        ErrorMessageMap.Add(30, "La fiche d'identité ne peut-être expédiée. Vous devez d'abord vous authentifier.")
        ErrorMessageMap.Add(40, "Vos droits en tant que membre regimail professional ont expirés.")
        ErrorDescMap.Add(40, "Afin de pouvoir créer de nouveaux messages selnemex, vous devez retrouver des droits membre Premium depuis votre Portail. En tant que membre standard, vous pouvez toujours ouvrir et lire des messages selnemex gratuitement.")
        ErrorMessageMap.Add(42, "Votre code de déverrouillage est invalide pour cette fiche d'identité!")
        ErrorDescMap.Add(42, "Le code de déverrouillage doit être saisi exactement de la même manière que vous l'avez reçu. Veuillez noter qu'il est sensibles aux caractères minuscule/majuscule.")
        ErrorMessageMap.Add(43, "Vous n'êtes pas autorisé à débuter une transaction regibill.")
        ' Codes 43 and 44 share the same description text as two independent literals.
        ErrorDescMap.Add(43, "Veuillez contacter votre fournisseur selnemex pour débloquer cette fonction.")
        ErrorMessageMap.Add(44, "Vous n'êtes pas autorisé à débuter une transaction regipay.")
        ErrorDescMap.Add(44, "Veuillez contacter votre fournisseur selnemex pour débloquer cette fonction.")
        ' Unlike most entries, the short message for code 45 itself, not only its description,
        ' contains a \n pair and an <email> token.
        ErrorMessageMap.Add(45, "Une des adresses e-mail des destinataires est bloquée par le filtre de la liste d'exclusion de regipay.\nDocument ou adresse concernés : <email>")
        ErrorDescMap.Add(45, "Vous pouvez définir une liste de domaines bloqués, sur le Portail de votre fournisseur selnemex, afin de les bloquer pour l'expédition regipay. La transaction concernée est adressée à l'un des domaines indiqué. Veuillez mofidier l'adresse du destinataire en accord avec ces règles.")
        ErrorMessageMap.Add(46, "Vous n'êtes pas autorisé à créer vos propres regiboxes.")
        ErrorDescMap.Add(46, "Veuillez vous connecter au portail web de votre fournisseur selnemex et commander la fonction regibox. Si vous ne le trouvez pas, alors veuillez contacter le support de votre fournisseur selnemex.")
        ErrorMessageMap.Add(47, "Ce propriétaire de regibox dépasse sa limite de taille.")
        ErrorMessageMap.Add(48, "Cette regibox n' a pas pu être trouvée.")
        ErrorMessageMap.Add(49, "Maximum atteint ou dépassé.")
        ErrorMessageMap.Add(52, "Un problème est survenu lors de l'accès sécurisé à l'Internet (Échec du protocole SSL/TLS).")
        ' The description for code 52 is the only text in this table that sends the user to an
        ' outside web page.
        ErrorDescMap.Add(52, "Veuillez signaler cette erreur avec ce texte à votre administrateur réseau. Dans la plupart des cas, un serveur proxy restrictif est la cause de ce problème.  S'il vous plaît assurer que ce PC est capable d'accéder à tous les liens internet nécessaires. Y compris les les listes de révocation de certificats sur les serveurs CRL! Pour en savoir plus: http://www.securemail-vendor.example/checkWhitelist.php")
        ErrorMessageMap.Add(53, "En ce moment, Votre fournisseur selnemex a regibox en mode de maintenance. Veuillez réessayer ultérieurement.")
        ErrorMessageMap.Add(54, "Impossible de réinitialiser votre mot de passe plus de 10 fois par heure. Veuillez attendre au moins 1 heure avant d'essayer à nouveau.")
        ErrorMessageMap.Add(55, "Le serveur PLS (Service de recherche de fournisseur) n'était pas en mesure de déterminer votre fournisseur selnemex.")
        ErrorDescMap.Add(55, "Veuillez utiliser la prochaine boîte de dialogue pour la configuration. Vous devez saisir votre identifiant selnemex au lieu de votre adresse mail.")
        ErrorMessageMap.Add(56, "Votre fournisseur selnemex  est actuellement en maintenance. Veuillez réessayer ultérieurement.")
        ErrorMessageMap.Add(57, "Le service de compensation selnemex  est actuellement en maintenance. Veuillez réessayer ultérieurement.")
        ErrorMessageMap.Add(58, "Problème de connexion Internet.")
        ErrorDescMap.Add(58, "Veuillez vérifier vos paramètres de connexion Firewall, Proxy et Internet.\n\nSi vous utilisez un Proxy avec authentification, veuillez saisir les valeurs requises dans la configuration de votre software selnemex.")
        ' The message for code 59 is written in English while its description is French, so the
        ' two maps are not uniform in language for this code.
        ErrorMessageMap.Add(59, "Internal Protocol Error.")
        ErrorDescMap.Add(59, "Souvent, cette erreur est due à une mauvaise configuration du proxy. Veuillez vérifier si l'accès à l'Internet nécessite un proxy. Si c'est le cas, veuillez saisir les paramètres proxy dans les boîtes de dialogue selnemex correspondantes.\nS'il vous plaît également vous assurer que vous avez la dernière version du programme et le fonctionnement de votre connexion Internet.")
        ErrorMessageMap.Add(60, "Fichier introuvable: <file>")
        ErrorMessageMap.Add(61, "Aucun fichier regfy décrypté disponible.")
        ErrorMessageMap.Add(62, "Entête d'information introuvable.")
        ErrorDescMap.Add(62, "Le fichier ne semble pas être un fichier selnemex.")
        ErrorMessageMap.Add(63, "ID de fichier non allouée.")
        ErrorMessageMap.Add(64, "Paramètre manquant. Assurez-vous que vous utiliser bien la dernière version du programme.")
        ErrorMessageMap.Add(65, "Impossible d'ouvrir la fiche d'identité.")
        ErrorMessageMap.Add(66, "Vous devez être connecté à un fournisseur selnemex pour cette fonction.")
        ErrorMessageMap.Add(67, "Veuillez d'abord créer un fichier selnemex.")
        ErrorMessageMap.Add(68, "La taille mémoire pour le programme est insuffisante. Veuillez expédier des pièces jointes de taille inférieure.")
        ErrorMessageMap.Add(69, "Un fichier ne peut être ouvert. Veuillez vérifier les répertoires et vos droits utilisateurs.")
        ErrorMessageMap.Add(70, "Désolé, mais le programme ne peut accéder au répertoire utilisateur. Veuillez vérifier vos droits.")
        ErrorMessageMap.Add(71, "Nombre de paramètre invalide. Assurez-vous que vous utiliser la dernière version du programme.")
        ErrorMessageMap.Add(72, "Une ou plusieurs adresses sont incorrectes.")
        ErrorMessageMap.Add(73, "Erreur lors de la copie vers le répertoire de destination. Veuillez vérifier vos droits.")
        ErrorMessageMap.Add(74, "Il n'existe pas d'information regibill valide dans ce document.")
        ErrorDescMap.Add(74, "Il ne s'agit pas d'un fichier regibill.")
        ErrorMessageMap.Add(75, "Fichier système manquant (verifiez la .dll / .so). Veuillez réinstaller le logiciel.")
        ErrorMessageMap.Add(76, "Vous devez vous connecter en utilisant un compte ayant un niveau d'authentification suffisant (en utilisant votre propre fichier d'identité).")
        ErrorMessageMap.Add(77, "Paramètre invalide.")
        ' Code 77 is the generic invalid-parameter entry; code 71 covers a wrong parameter count
        ' instead.
        ErrorDescMap.Add(77, "Il se peut qu'une donnée saisie soit incorrecte ou qu'une autre soit mauvaise (probablement tels que les paramètres de rappel etc.).")
        ErrorMessageMap.Add(78, "Le fichier indiqué est déjà un fichier regibill.")
        ErrorDescMap.Add(78, "Vous ne pouvez faire de ce document un document regibill, s'il est déjà enregistré comme document regibill.")
        ErrorMessageMap.Add(79, "Un seul destinataire par message.")
        ErrorMessageMap.Add(80, "Ce message utilise un algorithme de compression ou de cryptage, non supporté par votre client selnemex.")
        ErrorDescMap.Add(80, "Veuillez procéder à une mise à jour plus récente.")
        ErrorMessageMap.Add(81, "La signature du fournisseur manquant ou non valide.")
        ErrorMessageMap.Add(82, "La signature de la réponse du fournisseur manquant ou non valide.")
        ErrorMessageMap.Add(83, "Le fichier '<file>' ne peut pas être ouvert ou affiché. L'accès au stockage externe a été refusé.")
        ErrorMessageMap.Add(84, "Le document PDF '<file>' n'a pas pu être traité.")
        ErrorMessageMap.Add(85, "Malheureusement, le programme n'arrive pas à créer le chemin '<path>'. Veuillez vérifier vos permissions.")
        ' After 85 the numbering jumps to 96, leaving 86 to 95 without any text.
        ErrorMessageMap.Add(96, "Débordement.")
        ErrorMessageMap.Add(97, "Votre fournisseur selnemex ne prends pas en charge cette fonctionnalité. Veuillez contacter votre fournisseur pour savoire si la fonctionnalité sera prochainement pris en charge.")
        ErrorMessageMap.Add(98, "Utilisateur suspendu.")
        ErrorMessageMap.Add(99, "Désolé, mais une erreur interne est survenue. Veuillez contacter votre service support.")
        ' The description for code 99 is only the <details> token, so it shows no real explanation
        ' unless the reading code replaces that token.
        ErrorDescMap.Add(99, "<details>")

        ' The 200-range block concerns certificates, the mobile number and SMS unlock code,
        ' supported authentication methods and permissions; none of its codes has a description.
        ErrorMessageMap.Add(200, "Certificat invalide ou illisible.")
        ErrorMessageMap.Add(201, "L'adresse e-mail de votre certificat ne correspondent pas aux données de votre compte selnemex.")
        ErrorMessageMap.Add(202, "Le nom de votre certificat ne correspondent pas aux données de votre compte selnemex.")
        ErrorMessageMap.Add(203, "Afin de pouvoir vous authentifier, vous devez ajouter votre numéro de téléphone mobile à votre compte selnemex.")
        ErrorMessageMap.Add(204, "Nous n'étions pas capables de vous envoyer votre code de déverrouillage par SMS.")
        ErrorMessageMap.Add(205, "Votre fournisseur selnemex ne prend pas en charge cette méthode d'authentification.")
        ErrorMessageMap.Add(206, "Vous n'avez pas suffisamment de permissions pour terminer cette opération.")

        ErrorMessageMap.Add(301, "Vous êtes déjà membre de ce regibox sous le nom '<boxname>'.")
        ErrorMessageMap.Add(302, "Vous avez déjà un fichier ou un répertoire nommé '<name>'. Veuillez nommer le regibox autrement ou renommer le fichier existant.")
        ErrorMessageMap.Add(303, "Cet utilisateur est le propriétaire de cette Regibox et ne peut être invité.")
        ' In a VB literal a doubled quote stands for one quote character and \\ stays as two
        ' backslashes, so the displayed list of forbidden characters reads (/?\\<>:*|").
        ErrorMessageMap.Add(304, "Le nom du fichier '<name>' est invalide. Il sera donc ignoré. Évitez les caractères spéciaux (/?\\<>:*|"") et les termes 'lptN', 'comN', 'con', 'nul' ou 'prn'.")
        ErrorMessageMap.Add(305, "Vous avez déjà accepté une invitation à ce regibox.")
        ErrorMessageMap.Add(306, "Vous avez déjà un regibox nommé '<boxname>'. Veuillez choisir un autre nom pour le regibox.")
        ErrorMessageMap.Add(307, "Une erreur de base de données a eu lieu. Détails:\n<error>")
        ErrorMessageMap.Add(308, "Impossible d'ouvrir la base de données '<db>'")
        ErrorMessageMap.Add(309, "Impossibe d'envoyer le message. Erreur:\n\n<error>")
        ErrorMessageMap.Add(310, "La configuration n'est pas valide en raison de changements matériels ou d'une mise à jour.")
        ' Codes 311 and 312 are plain status words rather than failures, yet they share the same
        ' map and the same lookup as the errors.
        ErrorMessageMap.Add(311, "Online.")
        ErrorMessageMap.Add(312, "Offline.")
        ErrorMessageMap.Add(313, "Vos modifications de fichier '<file>' ont été écrasées par '<author>' le <date>.")
        ErrorMessageMap.Add(314, "Vous n'avez pas de droits d'écriture sur cette"" regibox, mais vous venez d'ajouter ou de modifier un fichier nommé '<name>'. Ces modifications ne seront pas transférées ! Elles seront également écrasées lorsque les mises à jour d'un fichier de ce nom seront téléchargées. Veuillez stocker ce fichier ou ces modifications ailleurs que dans cette regibox.")
        ErrorMessageMap.Add(315, "La base de données n'indique pas si une autre instance regibox est en cours d'exécution. Vérifiez les processus en cours d'exécution.")
        ' Code 316 is skipped, so 315 and 317 describe the instance state of the database without
        ' a code between them.
        ErrorMessageMap.Add(317, "Il existe déjà une instance regibox fonctionnant sur cette base de données.")
        ErrorMessageMap.Add(318, "La dernière version du fichier '<file>' est corrumpue. C'est pourquoi elle était mise 'Local off' pour pour empêcher le téléchargement. Veuillez demander à l'auteur de ce fichier d'actualiser le fichier, svp.")
        ErrorMessageMap.Add(319, "Le regibox '<boxname>' a été supprimé parce que l'identifiant de l'utilisateur est invalide. Cela peut également se passer lorsqu'un utilisateur ou un regibox est supprimé.")
        ' This is the entry with the most tokens here: <boxname>, <providerVersion>,
        ' <minProviderVersion> and <providerUrl>.
        ErrorMessageMap.Add(320, "Le fournisseur selnemex, qui héberge le regibox '<boxname>' est à la version '<providerVersion>'. Comme votre logiciel regibox est seulement compatible avec selnemex provider version à partir de '<minProviderVersion>', veuillez demander démander à l'administrateur de '<providerUrl>' de mettre à jour le logiciel selnemex provider, svp.")
        ErrorMessageMap.Add(321, "Invitation échouée <email>.")
        ErrorMessageMap.Add(322, "Le fichier pour regibox '<boxname>' a été supprimé. La synchronisation de ce regibox sera donc arrêtée.")
        ErrorMessageMap.Add(323, "N'essayez pas le port 465 car libcurl risque de raccrocher.")
        ErrorMessageMap.Add(324, "Le fichier '<file>' existe et vous ne pouvez pas le changer.")
        ErrorMessageMap.Add(325, "L'état actuel de l'instance n'est pas valable pour cet appel.")
        ErrorMessageMap.Add(326, "L'UID spécifié n'est pas valable.")
        ErrorMessageMap.Add(327, "Le chemin donné est un dossier.")
        ' Code 328 repeats the forbidden-character list of code 304 but asks for a different name
        ' instead of saying that the file will be ignored.
        ErrorMessageMap.Add(328, "Le nom du fichier '<file>' est invalide. Veuillez choisir un autre nom. Évitez les caractères spéciaux (/?\\<>:*|"") et les termes 'lptN', 'comN', 'con', 'nul' ou 'prn'.")
        ErrorMessageMap.Add(329, "L'ID de rôle spécifié n'est pas valable.")
        ErrorMessageMap.Add(330, "La regibox n'a pas été transmise et ne peut donc pas être supprimée.")
        ErrorMessageMap.Add(331, "Sans compte regibox actif, vous ne pouvez utiliser qu'une seule regibox à la fois. Vous devez supprimer la regibox existante de vos regibox pour accepter cette invitation (Editer regibox -> Quitter ce regibox).")
        ErrorMessageMap.Add(332, "Cette invitation de regibox n'est pas valable.")
        ErrorMessageMap.Add(333, "La boîte de registre '<boxname>' a été corrompue.")
        ' Code 333 is the only code in the 300-range block that also has a description.
        ErrorDescMap.Add(333, "Cela s'est très probablement produit dans le passé. Plus aucun changement de fichier ne sera accepté dans cette boîte. Veuillez créer une nouvelle boîte à sa place.")
        ErrorMessageMap.Add(334, "Le dossier '<file>' a été supprimé.")
        ErrorMessageMap.Add(335, "Le dossier '<file>' n'est pas vide.")

        ' Code 999 is the entry for an unknown code; nothing in this module redirects an unlisted
        ' code to it.
        ErrorMessageMap.Add(999, "Code erreur inconnue.")
        ErrorDescMap.Add(999, "Désolé, mais il n'existe pas d'information supplémentaire concernant l'erreur. Veuillez vérifier que vous avez bien saisi toute les informations. Si l'erreur réappârait, veuillez contacter le support de votre fournisseur selnemex.")
    End Sub

End Module
