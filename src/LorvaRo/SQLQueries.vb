''' <summary>
''' Const members are plain SQL. ReadOnly members are built at start-up by DossierFileLifecycleSql,
''' which replaces their $...$ tokens. The views named in these queries must already exist when a
''' query runs.
''' </summary>
Module SQLQueries
    ''' <summary>
    ''' Fills an empty SequenceInGuid only, where NULL and '' count alike, so an existing link is
    ''' never overwritten. UPDATE ... FROM needs SQLite 3.33 or later. When the view gives several
    ''' rows for one ID, SQLite uses one of them, and which one is not defined.
    ''' </summary>
    Public Const vw_UpdateSequenceInGuidsExec As String = "UPDATE TreeNodeData SET SequenceInGuid = CASE " & "    WHEN vw.isSeqInsert = 1 " & "    THEN vw.SequenceNx " & "    ELSE TreeNodeData.SequenceInGuid END" & " FROM vw_UpdateSequenceGuids vw" & " WHERE TreeNodeData.ID = vw.ID" & " AND vw.isSeqInsert = 1" & " AND COALESCE(TreeNodeData.SequenceInGuid,'') = '' "

    ''' <summary>
    ''' Same as the inclusion update, but matches on DeleteSubmitNumber through isSeqExclude and
    ''' fills only an empty SequenceExGuid.
    ''' </summary>
    Public Const vw_UpdateSequenceExGuidsExec As String = "UPDATE TreeNodeData SET SequenceExGuid = CASE " & "    WHEN vw.isSeqExclude = 1  " & "    THEN vw.SequenceNx " & "    ELSE TreeNodeData.SequenceExGuid END" & " FROM vw_UpdateSequenceGuids vw" & " WHERE TreeNodeData.ID = vw.ID" & " AND vw.isSeqExclude = 1" & " AND COALESCE(TreeNodeData.SequenceExGuid,'') = '' "

    ''' <summary>
    ''' IS NOT treats NULL against a value as a difference, and rows that already match are not
    ''' updated at all. That keeps unchanged rows out of TreeNodeData_Log.
    ''' </summary>
    Public Const vw_UpdateMainCountryCodeExec As String = "
UPDATE TreeNodeData
SET MainCountryCode = (
    SELECT vt.TopParentAttributes
    FROM v_TopParentCountryAttributes vt
    WHERE vt.NodeId = TreeNodeData.NodeId
)
WHERE EXISTS (
    SELECT 1
    FROM v_TopParentCountryAttributes vt
    WHERE vt.NodeId = TreeNodeData.NodeId
      AND TreeNodeData.MainCountryCode IS NOT vt.TopParentAttributes
)
"

    ''' <summary>
    ''' Every node inherits the country code and folder name of its root, the node whose MainNodeID
    ''' is NULL. A DossierSectionData code, when present and non-NULL, takes precedence over
    ''' Attributes. Only a root in folder 'm1' with a non-empty code passes that code down; every
    ''' other combination gives 'RC'. A NULL root folder name matches no WHEN and gives NULL. Nodes
    ''' that are not reached from any root also get NULL through the LEFT JOIN.
    ''' </summary>
    Public Const vTopParentCountryAttributes As String = "
WITH RECURSIVE NodeHierarchy AS (
    -- Базовый случай - начинаем с всех узлов
    SELECT 
        t.NodeId,
        t.MainNodeID,
        t.NodeId as RootNodeId,
        CASE
            WHEN sectionData.NodeId IS NOT NULL AND sectionData.RegionalCountryCode IS NOT NULL
                THEN sectionData.RegionalCountryCode
            ELSE t.Attributes
        END as RootAttributes,
        CASE WHEN sectionData.NodeId IS NOT NULL THEN sectionData.EaesFolderName ELSE t.EaesFolderName END as RootEaesFolderName,
        1 as Level
    FROM TreeNodeData t
    LEFT JOIN DossierSectionData sectionData ON sectionData.NodeId=t.NodeId
    WHERE t.MainNodeID IS NULL  -- Корневые узлы
    
    UNION ALL
    
    -- Рекурсивная часть - движемся вниз по дереву
    SELECT 
        t.NodeId,
        t.MainNodeID,
        h.RootNodeId,
        h.RootAttributes,
        h.RootEaesFolderName,
        h.Level + 1
    FROM TreeNodeData t
    INNER JOIN NodeHierarchy h ON t.MainNodeID = h.NodeId
)

-- Финальный запрос с обработкой условий для TopParentAttributes
SELECT DISTINCT
    t.NodeId,
    CASE 
        WHEN (nh.RootAttributes IS NULL OR nh.RootAttributes = '') AND nh.RootEaesFolderName = 'm1' 
            THEN 'RC'
        WHEN (nh.RootAttributes IS NULL OR nh.RootAttributes = '') AND nh.RootEaesFolderName <> 'm1' 
            THEN 'RC'
        WHEN (nh.RootAttributes IS NOT NULL AND nh.RootAttributes <> '') AND nh.RootEaesFolderName = 'm1' 
            THEN nh.RootAttributes
        WHEN (nh.RootAttributes IS NOT NULL AND nh.RootAttributes <> '') AND nh.RootEaesFolderName <> 'm1' 
            THEN 'RC'
    END as TopParentAttributes
FROM TreeNodeData t
LEFT JOIN NodeHierarchy nh ON t.NodeId = nh.NodeId
ORDER BY t.NodeId;
     "
    ''' <summary>
    ''' Template for vTreeNodeDataInit, where DossierFileLifecycleSql.ExpandLifecycleExpressions
    ''' fills the three $...$ tokens. A DossierSectionData row overrides name, number, doc code and
    ''' folder, and its RegionalCountryCode 'RC' is shown as ''. Show columns read '%04d - ' plus a
    ''' numeral, so SequenceNum 7 with protect type 2 gives '0007 - II'. When the file has an
    ''' exclusion sequence and its first non-rejected replacement has an inclusion sequence,
    ''' SequenceExShow and ActualSequenceExGuid show that replacement's sequence. SequenceExNum and
    ''' the other SequenceEx detail columns switch only when the own exclusion sequence is protect
    ''' type 4. Rows sort by Level, then the matching TreeNodeDefault ID or the own ID, then Index.
    ''' </summary>
    Private Const vTreeNodeDataTemplate As String = "
SELECT t.ID, vFirstNextNode.FirstNotRejectedNodeId,
CASE
	WHEN vFirstNextNode.FirstNotRejectedNodeId is null THEN sIN.SequenceNx
	WHEN sIN.SequenceNum is null THEN
	NULL
	ELSE
	sIN.SequenceNx
END as ActualSequenceInGuid,
 CASE
		WHEN vFirstNextNode.FirstNotRejectedNodeId is null THEN 
			CASE 
			WHEN sEX.SequenceProtectTypeNx=4 THEN NULL 
			ELSE sEX.SequenceNx
			END
		WHEN sEX.SequenceNum is null THEN NULL
        WHEN sINFirstNextNode.SequenceNum is null THEN 
			CASE 
			WHEN sEX.SequenceProtectTypeNx=4 THEN NULL
			ELSE sEX.SequenceNx  -- нет следующего файла на замену
			END
		ELSE
			CASE 
				WHEN sEX.SequenceProtectTypeNx=4   THEN sINFirstNextNode.SequenceNx 
				ELSE sINFirstNextNode.SequenceNx 
			END    
	END as ActualSequenceExGuid,
    $LifecycleImageIndexExpression$ AS ImageIndex,
    $LifecycleSelectedImageIndexExpression$ AS SelectedImageIndex,
	$DossierFileUnderlyingImageIndexExpression$ AS DossierFileUnderlyingImageIndex,
	t.DossierFileNodeKind,
	t.DossierFileDiagnosticState,
	t.SequenceInGuid,
    t.SequenceExGuid,
	CASE WHEN sectionData.NodeId IS NOT NULL THEN sectionData.BaseName ELSE t.FileName END AS FileName,
    CASE WHEN sectionData.NodeId IS NOT NULL THEN sectionData.NameOverride ELSE t.SectionNameOverride END AS SectionNameOverride,
    t.MainNodeID,
    t.CheckBoxEnabled,
    t.CheckBoxVisible,
    t.Checked,
    t.IsExpanded,
    t.MainDrugRegistrationDocCode,
    t.MainCountryCode,
    t.[Index],
    t.Level,
    t.MainCTDNum,
    CASE WHEN sectionData.NodeId IS NOT NULL THEN sectionData.SectionNumber ELSE t.OtdNumber END AS OtdNumber,
    CASE WHEN sectionData.NodeId IS NOT NULL THEN sectionData.EaesDocCode ELSE t.EaesDocCode END AS EaesDocCode,
    CASE WHEN sectionData.NodeId IS NOT NULL THEN sectionData.EaesFolderName ELSE t.EaesFolderName END AS EaesFolderName,
    t.FilePath,
    t.MD5LikeHash,
    t.DossierAddDate,
    CASE
        WHEN sectionData.NodeId IS NOT NULL AND sectionData.RegionalCountryCode IS NOT NULL
            THEN CASE WHEN sectionData.RegionalCountryCode='RC' THEN '' ELSE sectionData.RegionalCountryCode END
        WHEN nodeAttributes.NodeId IS NOT NULL THEN nodeAttributes.Attributes
        ELSE t.Attributes
    END AS Attributes,
    strftime('%d.%m.%Y', datetime(sIN.SeqApplDate))  as MohSubmitDate,
    CASE WHEN sIN.SequenceNum >= 0 THEN sIN.SequenceNum ELSE NULL END as MohSubmitNumber,
    t.LinkedFileHash,
    t.FileOperationType,
    strftime('%d.%m.%Y', datetime(sEX.SeqApplDate))  as DeleteSubmitDate,
    CASE WHEN sEX.SequenceNum >= 0 THEN sEX.SequenceNum ELSE NULL END as DeleteSubmitNumber,
    t.DossierFileId,
     strftime('%d.%m.%Y', datetime(sIN.SeqNumResDate))  as InclusionDecisionDate,
    strftime('%d.%m.%Y', datetime(sEX.SeqNumResDate))  as ExclusionDecisionDate,
    sIN.SeqIsApproved as InclusionDecisionType,
    sEX.SeqIsApproved as ExclusionDecisionType,
    t.NodeId,
    CASE WHEN nodeAttributes.NodeId IS NOT NULL THEN nodeAttributes.AttributeType ELSE t.AttributeType END AS AttributeType,
    CASE WHEN sectionData.NodeId IS NOT NULL THEN sectionData.BaseName ELSE t.OriginalSectionName END AS OriginalSectionName,
    CASE WHEN sIN.SequenceNum >= 0 THEN sIN.SequenceProtectTypeNx ELSE NULL END as SubmissionProtectType,
    CASE WHEN sEX.SequenceNum >= 0 THEN sEX.SequenceProtectTypeNx ELSE NULL END as ExclusionProtectType,
    t.FileType,
    t.Status,
	
	CASE
	WHEN sIN.SequenceNum is null THEN
	NULL
	ELSE
	printf('%04d', sIN.SequenceNum) || ' - ' || 
		CASE
			WHEN sIN.SequenceProtectTypeNx=0 THEN 'N0'
			WHEN sIN.SequenceProtectTypeNx=1 THEN 'I'
			WHEN sIN.SequenceProtectTypeNx=2 THEN 'II'
			WHEN sIN.SequenceProtectTypeNx=3 THEN 'III'
			WHEN sIN.SequenceProtectTypeNx=4 THEN 'IV'
			WHEN sIN.SequenceProtectTypeNx=5 THEN 'V'
			ELSE sIN.SequenceProtectTypeNx
		END
	END as SequenceInShow,
     CASE
		WHEN sEX.SequenceNum is null THEN NULL
        WHEN sINFirstNextNode.SequenceNum is null THEN 
			CASE 
			WHEN sEX.SequenceProtectTypeNx=4 THEN NULL
			ELSE printf('%04d', sEX.SequenceNum) || ' - ' || 
				CASE
					WHEN sEX.SequenceProtectTypeNx=0 THEN 'N0'
					WHEN sEX.SequenceProtectTypeNx=1 THEN 'I'
					WHEN sEX.SequenceProtectTypeNx=2 THEN 'II'
					WHEN sEX.SequenceProtectTypeNx=3 THEN 'III'
					WHEN sEX.SequenceProtectTypeNx=4 THEN 'IV'
					WHEN sEX.SequenceProtectTypeNx=5 THEN 'V'
					ELSE sEX.SequenceProtectTypeNx
				END		-- нет следующего файла на замену
			END
		ELSE
			CASE 
				WHEN sEX.SequenceProtectTypeNx=4   THEN printf('%04d', sINFirstNextNode.SequenceNum) || ' - ' || CASE
								WHEN sINFirstNextNode.SequenceProtectTypeNx=0 THEN 'N0'
								WHEN sINFirstNextNode.SequenceProtectTypeNx=1 THEN 'I'
								WHEN sINFirstNextNode.SequenceProtectTypeNx=2 THEN 'II'
								WHEN sINFirstNextNode.SequenceProtectTypeNx=3 THEN 'III'
								WHEN sINFirstNextNode.SequenceProtectTypeNx=4 THEN 'IV'
								WHEN sINFirstNextNode.SequenceProtectTypeNx=5 THEN 'V'
								ELSE sINFirstNextNode.SequenceProtectTypeNx
							END
				ELSE printf('%04d', sINFirstNextNode.SequenceNum) || ' - ' || CASE
								WHEN sINFirstNextNode.SequenceProtectTypeNx=0 THEN 'N0'
								WHEN sINFirstNextNode.SequenceProtectTypeNx=1 THEN 'I'
								WHEN sINFirstNextNode.SequenceProtectTypeNx=2 THEN 'II'
								WHEN sINFirstNextNode.SequenceProtectTypeNx=3 THEN 'III'
								WHEN sINFirstNextNode.SequenceProtectTypeNx=4 THEN 'IV'
								WHEN sINFirstNextNode.SequenceProtectTypeNx=5 THEN 'V'
								ELSE sINFirstNextNode.SequenceProtectTypeNx
							END
			END    
	END as SequenceExShow,
    t.PagesCount,
    t.FileSize,
    t.FileSizeBytes,
    t.Sha1Hash,
    t.Sha256Hash,
    t.DigitalSignature,
    t.Md5Hash,
    t.SignatureMd5Hash,
    t.OriginalFilePath,
    CASE WHEN nodeAttributes.NodeId IS NOT NULL THEN nodeAttributes.AttributeNm ELSE t.AttributeNm END AS AttributeNm,
    CASE WHEN nodeAttributes.NodeId IS NOT NULL THEN nodeAttributes.AttributeMnf ELSE t.AttributeMnf END AS AttributeMnf,
    CASE WHEN nodeAttributes.NodeId IS NOT NULL THEN nodeAttributes.DrugProductName ELSE t.DrugProductName END AS DrugProductName,
    CASE WHEN nodeAttributes.NodeId IS NOT NULL THEN nodeAttributes.ActiveSubstanceName ELSE t.ActiveSubstanceName END AS ActiveSubstanceName,
    CASE WHEN nodeAttributes.NodeId IS NOT NULL THEN nodeAttributes.AuxiliarySubstanceName ELSE t.AuxiliarySubstanceName END AS AuxiliarySubstanceName,
    CASE WHEN nodeAttributes.NodeId IS NOT NULL THEN nodeAttributes.IndicationText ELSE t.IndicationText END AS IndicationText,
    sIN.SequenceNum as SequenceInNum,
    sIN.SequenceCountryCode as SequenceInCountryCode,
    sIN.SequenceProtectTypeNx as SequenceInProtectTypeNx,
    sIN.SequenceDescr as SequenceInDescr,
    sIN.SeqNumResDate as SequenceInResDate,
    sIN.SeqIsApproved as SequenceInIsApproved,
    sIN.SeqApplTypeNx as SequenceInApplTypeNx,
    strftime('%d.%m.%Y', datetime(sIN.SeqApplDate))  as SequenceInApplDate,
    CASE 
		WHEN sEX.SequenceProtectTypeNx=4   THEN  sINFirstNextNode.SequenceNum 
		ELSE sEX.SequenceNum 
	END     as SequenceExNum,
    sEX.SequenceCountryCode as SequenceExCountryCode,
	CASE 
		WHEN sEX.SequenceProtectTypeNx=4   THEN  sINFirstNextNode.SequenceProtectTypeNx 
		ELSE sEX.SequenceProtectTypeNx
	END as SequenceExProtectTypeNx,
    sEX.SequenceDescr as SequenceExDescr,
    	CASE 
		WHEN sEX.SequenceProtectTypeNx=4   THEN   strftime('%d.%m.%Y', datetime(sINFirstNextNode.SeqNumResDate))
		ELSE strftime('%d.%m.%Y', datetime(sEX.SeqNumResDate))
	END  as SequenceExResDate,
    CASE 
		WHEN sEX.SequenceProtectTypeNx=4   THEN  sINFirstNextNode.SeqIsApproved
		ELSE sEX.SeqIsApproved
	END as SequenceExIsApproved,
    CASE 
		WHEN sEX.SequenceProtectTypeNx=4   THEN   sINFirstNextNode.SeqApplTypeNx
		ELSE sEX.SeqApplTypeNx
	END as SequenceExApplTypeNx,
    
	CASE 
		WHEN sEX.SequenceProtectTypeNx=4   THEN   strftime('%d.%m.%Y', datetime(sINFirstNextNode.SeqApplDate)) 
		ELSE strftime('%d.%m.%Y', datetime(sEX.SeqApplDate))
	END  as SequenceExApplDate,
    t.ReplacedNodeID,
	COALESCE(tndf.ID,t.ID) as DefaultID,
    COALESCE(t.DossierSectionStructureState,'') AS DossierSectionStructureState,
    COALESCE(t.DossierSectionStructureOrigin,'') AS DossierSectionStructureOrigin,
    COALESCE(t.DossierSectionTemplateKey,'') AS DossierSectionTemplateKey
FROM TreeNodeData t
LEFT OUTER JOIN DossierSectionData sectionData ON sectionData.NodeId=t.NodeId
LEFT OUTER JOIN vDossierNodeAttributesProjection nodeAttributes ON nodeAttributes.NodeId=t.NodeId
LEFT OUTER JOIN Sequences sIN ON t.SequenceInGuid = sIN.SequenceNx
LEFT OUTER JOIN Sequences sEX ON t.SequenceExGuid = sEX.SequenceNx
LEFT OUTER JOIN v_ReplacementFirstNotRejectedNodeIds vFirstNextNode ON vFirstNextNode.OriginalNodeId = t.NodeId
LEFT OUTER JOIN TreeNodeData tFirstNextNode ON tFirstNextNode.NodeId = vFirstNextNode.FirstNotRejectedNodeId
LEFT OUTER JOIN Sequences sINFirstNextNode ON tFirstNextNode.SequenceInGuid = sINFirstNextNode.SequenceNx
LEFT OUTER JOIN Sequences sEXFirstNextNode ON tFirstNextNode.SequenceExGuid = sEXFirstNextNode.SequenceNx
LEFT OUTER JOIN TreeNodeData tFirstPrevNode ON tFirstPrevNode.NodeId = t.ReplacedNodeID
LEFT OUTER JOIN TreeNodeDefault tndf ON  COALESCE(tndf.OtdNumber,'')=COALESCE(CASE WHEN sectionData.NodeId IS NOT NULL THEN sectionData.SectionNumber ELSE t.OtdNumber END,'') AND COALESCE(tndf.MainCTDNum,'')=COALESCE(t.MainCTDNum,'') AND COALESCE(tndf.EaesDocCode ,'')=COALESCE(CASE WHEN sectionData.NodeId IS NOT NULL THEN sectionData.EaesDocCode ELSE t.EaesDocCode END,'')  AND COALESCE(tndf.EaesFolderName ,'')=COALESCE(CASE WHEN sectionData.NodeId IS NOT NULL THEN sectionData.EaesFolderName ELSE t.EaesFolderName END,'')
ORDER BY  t.Level ASC, COALESCE(tndf.ID,t.ID) ASC, t.[Index] ASC
"

    ''' <summary>
    ''' There is no IF NOT EXISTS, so this is for a new database only. The VARCHAR lengths are not
    ''' enforced by SQLite, and DATE and BOOLEAN are stored under numeric affinity.
    ''' </summary>
    Public Const tSequencesInit As String = "CREATE TABLE Sequences (SequenceNx TEXT PRIMARY KEY,SequenceNum INTEGER,SequenceCountryCode VARCHAR(10),SequenceProtectTypeNx INTEGER,SequenceDescr VARCHAR(255),SeqNumResDate DATE,SeqIsApproved BOOLEAN,SeqApplTypeNx INTEGER,SeqApplDate DATE);"

    ''' <summary>
    ''' The string holds three statements, so it must go through a call that runs all of them.
    ''' AUTOINCREMENT never reuses a LinkID, and vTreeNodeData_Merged derives virtual IDs from it.
    ''' The unique pair is ordered, so (A,B) and (B,A) may both exist.
    ''' </summary>
    Public Const tSiblingsNodeId As String = "CREATE TABLE IF NOT EXISTS SiblingsNodeId (
    LinkID INTEGER PRIMARY KEY AUTOINCREMENT, -- Уникальный ID связи (используется для генерации ID виртуальных файлов)
    Sibling1NodeId TEXT NOT NULL,             -- СТАРШИЙ (Target/Приемник): В эту папку мы подкладываем файлы
    Sibling2NodeId TEXT NOT NULL,             -- МЛАДШИЙ (Source/Источник): Из этой папки мы берем файлы
    Description TEXT,                         -- Описание (например, Объединение дублей 3.2.S)
    CreatedAt DATETIME DEFAULT CURRENT_TIMESTAMP,

    -- Запрещаем создавать дубликаты одной и той же связи
    CONSTRAINT UQ_SiblingsPair UNIQUE (Sibling1NodeId, Sibling2NodeId),

    -- Запрещаем связывать папку саму с собой
    CONSTRAINT CHK_NoSelfLoop CHECK (Sibling1NodeId <> Sibling2NodeId)
);

CREATE INDEX IF NOT EXISTS IX_Siblings_Target ON SiblingsNodeId (Sibling1NodeId);
CREATE INDEX IF NOT EXISTS IX_Siblings_Source ON SiblingsNodeId (Sibling2NodeId);
"

    ''' <summary>
    ''' Shows the files of each source folder in SiblingsNodeId a second time, under the matching
    ''' target folder. Folders are matched by a path made from each level's template key, else its
    ''' doc code, else 'OtdNumber:EaesFolderName'. Example: a root '3.2:m3' with a child coded 'D1'
    ''' gives '3.2:m3/D1'. A level with no key empties the path for itself and everything below it,
    ''' and empty paths are never matched. The descent only passes through rows with an empty
    ''' FilePath, and matching never crosses LinkIDs. When duplicate targets share a path, MIN takes
    ''' the lowest NodeId as text. Virtual rows get NodeId 'VIRT-&lt;LinkID&gt;-&lt;NodeId&gt;' and
    ''' a negative ID; for example ID 42 with LinkID 3 gives -(42 + 30000000) = -30000042. IDs stay
    ''' distinct across links only while the real ID is below 10000000. Both UNION ALL parts must
    ''' list the same columns in the same order.
    ''' </summary>
    Public Const vTreeNodeData_Merged As String = "
WITH RECURSIVE 
-- 1. Собираем ВСЕ вложения для ИСТОЧНИКОВ (Младшие/Source)
-- Проходим сквозь любые папки, даже без кодов, собираем все дерево вниз
SourceHierarchy AS (
    -- Якорь: Корневая папка-источник
    SELECT 
        s.LinkID,
        s.Sibling2NodeId AS RootNodeId,
        t.NodeId AS CurrentNodeId,
        t.EaesDocCode,
        COALESCE(t.DossierSectionTemplateKey, '') AS TemplateKey,
        COALESCE(NULLIF(t.DossierSectionTemplateKey, ''), NULLIF(t.EaesDocCode, ''),
                 NULLIF(COALESCE(t.OtdNumber, '') || ':' || COALESCE(t.EaesFolderName, ''), ':'), '') AS RelativePath
    FROM SiblingsNodeId s
    JOIN TreeNodeData t ON t.NodeId = s.Sibling2NodeId
    
    UNION ALL
    
    -- Рекурсия: Спускаемся вниз на любую глубину
    SELECT 
        h.LinkID,
        h.RootNodeId,
        child.NodeId,
        child.EaesDocCode,
        COALESCE(child.DossierSectionTemplateKey, '') AS TemplateKey,
        CASE WHEN h.RelativePath <> '' AND
                  COALESCE(NULLIF(child.DossierSectionTemplateKey, ''), NULLIF(child.EaesDocCode, ''),
                           NULLIF(COALESCE(child.OtdNumber, '') || ':' || COALESCE(child.EaesFolderName, ''), ':'), '') <> ''
             THEN h.RelativePath || '/' ||
                  COALESCE(NULLIF(child.DossierSectionTemplateKey, ''), NULLIF(child.EaesDocCode, ''),
                           NULLIF(COALESCE(child.OtdNumber, '') || ':' || COALESCE(child.EaesFolderName, ''), ':'), '')
             ELSE '' END AS RelativePath
    FROM SourceHierarchy h
    JOIN TreeNodeData child ON child.MainNodeId = h.CurrentNodeId
    WHERE COALESCE(child.FilePath, '') = ''
),

-- 2. Собираем ВСЕ вложения для ПРИЕМНИКОВ (Старшие/Target)
TargetHierarchy AS (
    -- Якорь: Корневая папка-приемник
    SELECT 
        s.LinkID,
        s.Sibling1NodeId AS RootNodeId,
        t.NodeId AS CurrentNodeId,
        t.EaesDocCode,
        COALESCE(t.DossierSectionTemplateKey, '') AS TemplateKey,
        COALESCE(NULLIF(t.DossierSectionTemplateKey, ''), NULLIF(t.EaesDocCode, ''),
                 NULLIF(COALESCE(t.OtdNumber, '') || ':' || COALESCE(t.EaesFolderName, ''), ':'), '') AS RelativePath
    FROM SiblingsNodeId s
    JOIN TreeNodeData t ON t.NodeId = s.Sibling1NodeId
    
    UNION ALL
    
    -- Рекурсия: Спускаемся вниз
    SELECT 
        h.LinkID,
        h.RootNodeId,
        child.NodeId,
        child.EaesDocCode,
        COALESCE(child.DossierSectionTemplateKey, '') AS TemplateKey,
        CASE WHEN h.RelativePath <> '' AND
                  COALESCE(NULLIF(child.DossierSectionTemplateKey, ''), NULLIF(child.EaesDocCode, ''),
                           NULLIF(COALESCE(child.OtdNumber, '') || ':' || COALESCE(child.EaesFolderName, ''), ':'), '') <> ''
             THEN h.RelativePath || '/' ||
                  COALESCE(NULLIF(child.DossierSectionTemplateKey, ''), NULLIF(child.EaesDocCode, ''),
                           NULLIF(COALESCE(child.OtdNumber, '') || ':' || COALESCE(child.EaesFolderName, ''), ':'), '')
             ELSE '' END AS RelativePath
    FROM TargetHierarchy h
    JOIN TreeNodeData child ON child.MainNodeId = h.CurrentNodeId
    WHERE COALESCE(child.FilePath, '') = ''
),

-- 3. Карта сопоставления (Мэппинг)
-- Сначала используем устойчивый ключ шаблона, а для старых проектов - код и относительный путь.
FolderMappingCandidates AS (
    SELECT 
        src.CurrentNodeId AS SourceFolderNodeId,
        tgt.CurrentNodeId AS TargetFolderNodeId,
        src.LinkID
    FROM SourceHierarchy src
    JOIN TargetHierarchy tgt ON 
        src.LinkID = tgt.LinkID -- Важно! Сопоставляем только в рамках одной пары сиблингов
        AND src.RelativePath <> ''
        AND src.RelativePath = tgt.RelativePath
),
FolderMapping AS (
    -- Один источник проецируем только в одну целевую папку, даже если структура повреждена дублями.
    SELECT SourceFolderNodeId, MIN(TargetFolderNodeId) AS TargetFolderNodeId, LinkID
    FROM FolderMappingCandidates
    GROUP BY SourceFolderNodeId, LinkID
)

-- =============================================
-- 4. ОСНОВНОЙ ЗАПРОС (UNION)
-- =============================================

-- ЧАСТЬ А: ОРИГИНАЛЬНЫЕ ДАННЫЕ (Без изменений)
SELECT 
    t.ID,
    t.NodeId,
    t.MainNodeId,
    -- ... (Здесь вставь все остальные поля из vTreeNodeData) ...
    t.FirstNotRejectedNodeId,
	t.ActualSequenceInGuid,
	t.ActualSequenceExGuid,
	t.ImageIndex,
	t.SelectedImageIndex,
	t.DossierFileUnderlyingImageIndex,
	t.DossierFileNodeKind,
	t.DossierFileDiagnosticState,
	t.SequenceInGuid,
	t.SequenceExGuid,
	t.FileName,
	t.SectionNameOverride,
	t.CheckBoxEnabled,
	t.CheckBoxVisible,
	t.Checked,
	t.IsExpanded,
	t.MainDrugRegistrationDocCode,
	t.MainCountryCode,
	t.[Index],
	t.Level,
	t.MainCTDNum,
	t.OtdNumber,
	t.EaesDocCode,
	t.EaesFolderName,
	t.FilePath,
	t.MD5LikeHash,
	t.DossierAddDate,
	t.Attributes,
	t.MohSubmitDate,
	t.MohSubmitNumber,
	t.LinkedFileHash,
	t.FileOperationType,
	t.DeleteSubmitDate,
	t.DeleteSubmitNumber,
	t.DossierFileId,
	t.InclusionDecisionDate,
	t.ExclusionDecisionDate,
	t.InclusionDecisionType,
	t.ExclusionDecisionType,
	t.AttributeType,
	t.OriginalSectionName,
	t.SubmissionProtectType,
	t.ExclusionProtectType,
	t.FileType,
	t.Status,
	t.SequenceInShow,
	t.SequenceExShow,
	t.PagesCount,
	t.FileSize,
	t.FileSizeBytes,
	t.Sha1Hash,
	t.Sha256Hash,
	t.DigitalSignature,
	t.Md5Hash,
	t.SignatureMd5Hash,
	t.OriginalFilePath,
	t.AttributeNm,
	t.AttributeMnf,
	t.DrugProductName,
	t.ActiveSubstanceName,
	t.AuxiliarySubstanceName,
	t.IndicationText,
	t.SequenceInNum,
	t.SequenceInCountryCode,
	t.SequenceInProtectTypeNx,
	t.SequenceInDescr,
	t.SequenceInResDate,
	t.SequenceInIsApproved,
	t.SequenceInApplTypeNx,
	t.SequenceInApplDate,
	t.SequenceExNum,
	t.SequenceExCountryCode,
	t.SequenceExProtectTypeNx,
	t.SequenceExDescr,
	t.SequenceExResDate,
	t.SequenceExIsApproved,
	t.SequenceExApplTypeNx,
	t.SequenceExApplDate,
	t.ReplacedNodeID,
	t.DefaultID,
    t.DossierSectionStructureState,
    t.DossierSectionStructureOrigin,
    t.DossierSectionTemplateKey
FROM vTreeNodeData t

UNION ALL

-- ЧАСТЬ Б: ВИРТУАЛЬНЫЕ ФАЙЛЫ (Через FolderMapping)
SELECT 
    -- Синтетический ID: -(ID + (LinkID * 10млн))
    -1 * (t.ID + (fm.LinkID * 10000000)) AS ID,
    
    -- Синтетический GUID: VIRT-{LinkID}-{GUID}
    printf('VIRT-%d-%s', fm.LinkID, t.NodeId) AS NodeId,
    
    -- ! ПОДМЕНА РОДИТЕЛЯ !
    fm.TargetFolderNodeId AS MainNodeId,
    
    -- Остальные поля копируем один-в-один
    -- ... (Здесь вставь все остальные поля из vTreeNodeData) ...
    t.FirstNotRejectedNodeId,
	t.ActualSequenceInGuid,
	t.ActualSequenceExGuid,
	t.ImageIndex,
	t.SelectedImageIndex,
	t.DossierFileUnderlyingImageIndex,
	t.DossierFileNodeKind,
	t.DossierFileDiagnosticState,
	t.SequenceInGuid,
	t.SequenceExGuid,
	t.FileName,
	t.SectionNameOverride,
	t.CheckBoxEnabled,
	t.CheckBoxVisible,
	t.Checked,
	t.IsExpanded,
	t.MainDrugRegistrationDocCode,
	t.MainCountryCode,
	t.[Index],
	t.Level,
	t.MainCTDNum,
	t.OtdNumber,
	t.EaesDocCode,
	t.EaesFolderName,
	t.FilePath,
	t.MD5LikeHash,
	t.DossierAddDate,
	t.Attributes,
	t.MohSubmitDate,
	t.MohSubmitNumber,
	t.LinkedFileHash,
	t.FileOperationType,
	t.DeleteSubmitDate,
	t.DeleteSubmitNumber,
	t.DossierFileId,
	t.InclusionDecisionDate,
	t.ExclusionDecisionDate,
	t.InclusionDecisionType,
	t.ExclusionDecisionType,
	t.AttributeType,
	t.OriginalSectionName,
	t.SubmissionProtectType,
	t.ExclusionProtectType,
	t.FileType,
	t.Status,
	t.SequenceInShow,
	t.SequenceExShow,
	t.PagesCount,
	t.FileSize,
	t.FileSizeBytes,
	t.Sha1Hash,
	t.Sha256Hash,
	t.DigitalSignature,
	t.Md5Hash,
	t.SignatureMd5Hash,
	t.OriginalFilePath,
	t.AttributeNm,
	t.AttributeMnf,
	t.DrugProductName,
	t.ActiveSubstanceName,
	t.AuxiliarySubstanceName,
	t.IndicationText,
	t.SequenceInNum,
	t.SequenceInCountryCode,
	t.SequenceInProtectTypeNx,
	t.SequenceInDescr,
	t.SequenceInResDate,
	t.SequenceInIsApproved,
	t.SequenceInApplTypeNx,
	t.SequenceInApplDate,
	t.SequenceExNum,
	t.SequenceExCountryCode,
	t.SequenceExProtectTypeNx,
	t.SequenceExDescr,
	t.SequenceExResDate,
	t.SequenceExIsApproved,
	t.SequenceExApplTypeNx,
	t.SequenceExApplDate,
	t.ReplacedNodeID,
	t.DefaultID,
    t.DossierSectionStructureState,
    t.DossierSectionStructureOrigin,
    t.DossierSectionTemplateKey
FROM vTreeNodeData t
JOIN FolderMapping fm ON t.MainNodeId = fm.SourceFolderNodeId
WHERE 
    COALESCE(t.FilePath, '') <> ''; -- Только файлы"

    ''' <summary>
    ''' Links each 'replace' row that has no ReplacedNodeID yet to a 'replacedby' row in the same
    ''' MainCountryCode. The link holds when that row's LinkedFileHash equals this row's MD5LikeHash
    ''' or its DossierFileId. A NULL MainCountryCode never matches. Candidates are taken in this
    ''' order: not protect type 4, then higher SequenceNum, then higher ID. The subquery is repeated
    ''' in WHERE so that rows with no candidate are left alone instead of having '' overwritten with
    ''' NULL. The two copies must stay identical.
    ''' </summary>
    Public Const vw_UpdateReplacedNodeIDs As String = "
        WITH Q1 AS (
            SELECT *
            FROM TreeNodeData
            WHERE COALESCE(MD5LikeHash,'')<>''
            AND COALESCE(ReplacedNodeID,'')=''
            AND FileOperationType = 'replace'
            AND COALESCE(LinkedFileHash,'')<>''
        )
        UPDATE TreeNodeData AS t1
        SET ReplacedNodeID = (
            SELECT t2.NodeId
            FROM TreeNodeData t2
            LEFT JOIN Sequences sIn ON sIn.SequenceNx = t2.SequenceInGuid
            WHERE t2.FileOperationType = 'replacedby'
            AND COALESCE(t2.LinkedFileHash,'')<>''
            AND t2.MainCountryCode = t1.MainCountryCode
            AND t2.NodeId <> t1.NodeId
            AND (
                t2.LinkedFileHash = t1.MD5LikeHash
                OR t2.LinkedFileHash = t1.DossierFileId
            )
            ORDER BY
                CASE WHEN COALESCE(sIn.SequenceProtectTypeNx,0) = 4 THEN 1 ELSE 0 END,
                COALESCE(sIn.SequenceNum,-1) DESC,
                t2.ID DESC
            LIMIT 1
        )
        WHERE EXISTS (
            SELECT 1
            FROM Q1
            WHERE Q1.ID = t1.ID
        )
        AND (
            SELECT t2.NodeId
            FROM TreeNodeData t2
            LEFT JOIN Sequences sIn ON sIn.SequenceNx = t2.SequenceInGuid
            WHERE t2.FileOperationType = 'replacedby'
            AND COALESCE(t2.LinkedFileHash,'')<>''
            AND t2.MainCountryCode = t1.MainCountryCode
            AND t2.NodeId <> t1.NodeId
            AND (
                t2.LinkedFileHash = t1.MD5LikeHash
                OR t2.LinkedFileHash = t1.DossierFileId
            )
            ORDER BY
                CASE WHEN COALESCE(sIn.SequenceProtectTypeNx,0) = 4 THEN 1 ELSE 0 END,
                COALESCE(sIn.SequenceNum,-1) DESC,
                t2.ID DESC
            LIMIT 1
        ) IS NOT NULL;"

    ''' <summary>
    ''' Distinct sequence tuples over all files. Unsequenced files contribute SequenceNx NULL with
    ''' SequenceNum -1.
    ''' </summary>
    Public Const v_GetSequenceRecords As String = "SELECT DISTINCT  SequenceNx, SequenceNum, CountryCode2, SeqNumTypeInt FROM v_AllFilesSequenceRecords"

    Public Const v_GetSequenceRecordsNodeId As String = "SELECT DISTINCT  SequenceNx, SequenceNum, CountryCode2, SeqNumTypeInt FROM v_AllFilesSequenceRecords WHERE NodeId=@NodeId"

    ''' <summary>
    ''' In WHERE, AND binds tighter than OR, so the test reads (guid set AND guid not empty) OR
    ''' (guid NULL AND ...). Without a guid, SequenceNum and SeqNumTypeInt are -1; with an unknown
    ''' guid they are 0. Unlike v_AllFilesSequenceRecords, it returns no ID or isSeqIn columns.
    ''' </summary>
    Public Const old_v_GetSequenceRecords As String = "
               SELECT DISTINCT
    t.MainCountryCode,
    sq.SequenceNx,
    COALESCE(s.SequenceNum, CASE WHEN sq.SequenceNx IS NULL THEN -1 ELSE 0 END) as SequenceNum,
    COALESCE(NULLIF(s.SequenceCountryCode,''), CASE WHEN sq.SequenceNx IS NULL THEN COALESCE(NULLIF(t.MainCountryCode,''),'RC') ELSE 'RC' END) as CountryCode2,
    COALESCE(s.SequenceProtectTypeNx, CASE WHEN sq.SequenceNx IS NULL THEN -1 ELSE 0 END) as SeqNumTypeInt
FROM TreeNodeData t
LEFT JOIN (
    SELECT DISTINCT SequenceInGuid as SequenceNx, NodeId
    FROM TreeNodeData 
    UNION
    SELECT DISTINCT t.SequenceExGuid as SequenceNx, t.NodeId
    FROM TreeNodeData t 
	LEFT OUTER JOIN v_ReplacementFirstNotRejectedNodeIds vFirstNextNode ON vFirstNextNode.OriginalNodeId = t.NodeId
    WHERE SequenceExGuid IS NOT NULL AND SequenceExGuid <> '' OR (SequenceExGuid IS NULL  AND (FileOperationType='delete' or (FileOperationType='replacedby' AND vFirstNextNode.FirstNotRejectedNodeId IS NOT NULL)))
) sq ON sq.NodeId = t.NodeId
LEFT OUTER JOIN Sequences s ON s.SequenceNx = sq.SequenceNx
WHERE COALESCE(t.FilePath,'')<>'' AND COALESCE(t.MainDrugRegistrationDocCode,'')<>''   "

    Public Const v_GetSequenceRecords_selnd As String = "
WITH RECURSIVE
TreeBranch AS (
    SELECT NodeId, MainNodeID, MainCountryCode
    FROM TreeNodeData
    WHERE NodeId = @nodeId
    
    UNION ALL
    
    SELECT t.NodeId, t.MainNodeID, t.MainCountryCode
    FROM TreeNodeData t
    INNER JOIN TreeBranch tb ON t.MainNodeID = tb.NodeId
)
SELECT DISTINCT  t.SequenceNx, t.SequenceNum, t.CountryCode2, t.SeqNumTypeInt 
FROM v_AllFilesSequenceRecords t
INNER JOIN TreeBranch tb ON t.NodeId = tb.NodeId
"
    ''' <summary>
    ''' The columns come back as SequenceNx, MainCountryCode, SequenceNum, CountryCode2,
    ''' SeqNumTypeInt, an order that differs from v_GetSequenceRecords_selnd. The exclusion branch
    ''' does not require a FilePath or doc code, and in its WHERE AND binds tighter than OR.
    ''' </summary>
    Public Const old_v_GetSequenceRecords_selnd As String = "
        WITH RECURSIVE
        TreeBranch AS (
            SELECT NodeId, MainNodeID, MainCountryCode
            FROM TreeNodeData
            WHERE NodeId = @nodeId
            
            UNION ALL
            
            SELECT t.NodeId, t.MainNodeID, t.MainCountryCode
            FROM TreeNodeData t
            INNER JOIN TreeBranch tb ON t.MainNodeID = tb.NodeId
        )
        SELECT DISTINCT
            sq.SequenceNx,
            sq.MainCountryCode,
            COALESCE(s.SequenceNum, CASE WHEN sq.SequenceNx IS NULL THEN -1 ELSE 0 END) as SequenceNum,
            COALESCE(NULLIF(s.SequenceCountryCode,''), CASE WHEN sq.SequenceNx IS NULL THEN COALESCE(NULLIF(sq.MainCountryCode,''),'RC') ELSE 'RC' END) as CountryCode2,
            COALESCE(s.SequenceProtectTypeNx, CASE WHEN sq.SequenceNx IS NULL THEN -1 ELSE 0 END) as SeqNumTypeInt
        FROM (
            SELECT DISTINCT 
                t.SequenceInGuid as SequenceNx,
                t.MainCountryCode
            FROM TreeNodeData t
            INNER JOIN TreeBranch tb ON t.NodeId = tb.NodeId
            WHERE COALESCE(t.FilePath,'')<>'' AND COALESCE(t.MainDrugRegistrationDocCode,'')<>''
            
            UNION
            
            SELECT DISTINCT 
                t.SequenceExGuid as SequenceNx,
                t.MainCountryCode
            FROM TreeNodeData t
            INNER JOIN TreeBranch tb ON t.NodeId = tb.NodeId
            LEFT OUTER JOIN v_ReplacementFirstNotRejectedNodeIds vFirstNextNode ON vFirstNextNode.OriginalNodeId = t.NodeId
            WHERE t.SequenceExGuid IS NOT NULL AND t.SequenceExGuid <> '' OR (SequenceExGuid IS NULL  AND (FileOperationType='delete' or (FileOperationType='replacedby' AND vFirstNextNode.FirstNotRejectedNodeId IS NOT NULL)))
        ) sq
        LEFT OUTER JOIN Sequences s ON s.SequenceNx = sq.SequenceNx
        "

    Public Const v_getSeqEvalutedReplacingRemovingFiles As String = "
       SELECT DISTINCT t.*
FROM vTreeNodeData t
INNER JOIN v_AllFilesSequenceRecords v ON t.ID = v.ID
INNER JOIN vTreeNodeData t2 ON t.ReplacedNodeID = t2.NodeId
LEFT JOIN Sequences S ON t2.SequenceInGuid = S.SequenceNx
WHERE 
    (
        (@SECGUID IS NULL AND v.SequenceNx IS NULL AND v.SequenceNum = -1 AND v.CountryCode2=@CountryCode)
        OR
        (@SECGUID IS NOT NULL AND v.SequenceNx = @SECGUID)
    )
    AND (S.SeqIsApproved IS NULL OR S.SeqIsApproved != TRUE)"

    Public Const v_selectTreeNodesWithAncestorsBySequence As String = "
WITH RECURSIVE Ancestors AS (
                        SELECT *
                        FROM TreeNodeData
                        WHERE NodeId IN (
                            SELECT sequenceRecord.NodeId
                            FROM v_AllFilesSequenceRecords sequenceRecord
                            WHERE sequenceRecord.SequenceNx = @SECGUID
                        )

                        UNION

                        SELECT t.*
                        FROM TreeNodeData t
                        INNER JOIN Ancestors a ON t.NodeId = a.MainNodeID
                    )
                    SELECT v.*
                    FROM vTreeNodeData v
                    INNER JOIN Ancestors a ON v.ID = a.ID;
"

    Public Const v_selectTreeNodesBySequence As String = "
SELECT DISTINCT t.*
FROM vTreeNodeData t
LEFT JOIN v_AllFilesSequenceRecords v ON t.ID = v.ID
WHERE 
    (@SECGUID IS NULL AND v.SequenceNx IS NULL AND v.SequenceNum = -1)
    OR
    (@SECGUID IS NOT NULL AND v.SequenceNx = @SECGUID)
"

    ''' <summary>
    ''' Nearest ancestor with a non-empty EaesDocCode; the node's own code, at Lvl 0, is ignored.
    ''' Example: file, then a folder with no code, then a folder coded 'D1' gives 'D1'. With no such
    ''' ancestor the result is ''.
    ''' </summary>
    Public Const v_FirstParentEaesDocCodeInit As String = "
WITH RECURSIVE Ancestors AS (
    SELECT
        NodeId AS OriginalNodeId,
        NodeId AS CurrentNodeId,
        MainNodeID,
        EaesDocCode,
        0 AS Lvl
    FROM TreeNodeData

    UNION ALL

    SELECT
        a.OriginalNodeId,
        p.NodeId AS CurrentNodeId,
        p.MainNodeID,
        p.EaesDocCode,
        a.Lvl + 1
    FROM Ancestors a
    INNER JOIN TreeNodeData p ON a.MainNodeID = p.NodeId
),
FirstParentDocCode AS (
    SELECT
        OriginalNodeId,
        MIN(Lvl) AS ParentLevel
    FROM Ancestors
    WHERE Lvl > 0
      AND COALESCE(EaesDocCode, '') <> ''
    GROUP BY OriginalNodeId
)
SELECT
    t.NodeId,
    COALESCE(a.EaesDocCode, '') AS ParentEaesDocCode
FROM TreeNodeData t
LEFT JOIN FirstParentDocCode fp ON fp.OriginalNodeId = t.NodeId
LEFT JOIN Ancestors a
       ON a.OriginalNodeId = fp.OriginalNodeId
      AND a.Lvl = fp.ParentLevel
ORDER BY t.NodeId;
     "

    ''' <summary>
    ''' A NULL code that becomes '' counts as a change under IS NOT. Files left with an empty code
    ''' are excluded from v_AllFilesSequenceRecords, so they appear in no sequence query.
    ''' </summary>
    Public Const vw_UpdateMainDrugRegistrationDocCode As String = "
UPDATE TreeNodeData
SET MainDrugRegistrationDocCode = (
    SELECT v.ParentEaesDocCode
    FROM v_FirstParentEaesDocCode v
    WHERE v.NodeId = TreeNodeData.NodeId
)
WHERE EXISTS (
    SELECT 1
    FROM v_FirstParentEaesDocCode v
    WHERE v.NodeId = TreeNodeData.NodeId
      AND TreeNodeData.MainDrugRegistrationDocCode IS NOT v.ParentEaesDocCode
)
"

    ''' <summary>
    ''' Follows ReplacedNodeID forward to nodes that nothing replaces. Where two nodes replace the
    ''' same one, an original gets one row per end node. A file that was never replaced gets a
    ''' single row with NULL.
    ''' </summary>
    Public Const v_ReplacementLastNodeIdsInit As String = "
WITH RECURSIVE ReplacementChain AS (
    -- Базовый случай: берем все строки и их прямые замены
    SELECT 
        t1.NodeId as OriginalNodeId,
        t2.NodeId as ReplacementNodeId,
        1 as Level
    FROM TreeNodeData t1
    LEFT JOIN TreeNodeData t2 ON t1.NodeId = t2.ReplacedNodeID
    WHERE COALESCE(t1.FilePath, '') <> ''  -- Добавляем условие для FilePath

    UNION ALL

    -- Рекурсивная часть: ищем следующие замены
    SELECT 
        rc.OriginalNodeId,
        t.NodeId as ReplacementNodeId,
        rc.Level + 1
    FROM ReplacementChain rc
    JOIN TreeNodeData t ON rc.ReplacementNodeId = t.ReplacedNodeID
),
LastNodes AS (
    -- Находим NodeId, которые никто не заменяет (конечные узлы)
    SELECT DISTINCT r.ReplacementNodeId as NodeId
    FROM ReplacementChain r
    WHERE r.ReplacementNodeId IS NOT NULL
    AND NOT EXISTS (
        SELECT 1 
        FROM TreeNodeData t 
        WHERE t.ReplacedNodeID = r.ReplacementNodeId
    )
),
FinalReplacements AS (
    -- Связываем исходные узлы с их конечными заменами
    SELECT DISTINCT
        rc.OriginalNodeId,
        ln.NodeId as FinalNodeId
    FROM ReplacementChain rc
    JOIN LastNodes ln ON rc.ReplacementNodeId = ln.NodeId
)
-- Финальный результат
SELECT 
    t.NodeId as OriginalNodeId,
    fr.FinalNodeId as LastReplacementNodeId
FROM TreeNodeData t
LEFT JOIN FinalReplacements fr ON t.NodeId = fr.OriginalNodeId
WHERE COALESCE(t.FilePath, '') <> ''  -- Дополнительная проверка в финальной выборке
ORDER BY t.NodeId, fr.FinalNodeId;
"
    ''' <summary>
    ''' For each file, finds the nearest forward replacement along ReplacedNodeID whose inclusion
    ''' sequence is not protect type 4. A missing sequence counts as type 0 and therefore stops the
    ''' walk. Example: A is replaced by B (type 4), which is replaced by C (type 1), so A maps to C.
    ''' Replacements at the same level are ranked types 1, 2, 3, 5 first, then higher SequenceNum,
    ''' then higher NodeId. This gives one row per file, NULL when nothing qualifies. The ordering
    ''' mirrors vw_UpdateReplacedNodeIDs and qRepairDeleteInProtect4, which also put type 4 last and
    ''' the higher SequenceNum first.
    ''' </summary>
    Public Const v_ReplacementFirstNotRejectedNodeIdsInit As String = "
WITH RECURSIVE ReplacementChain AS (
    -- Базовый случай: берем все строки и их прямые замены
    SELECT 
        t1.NodeId as OriginalNodeId,
        t2.NodeId as ReplacementNodeId,
        1 as Level,
        CASE 
            WHEN COALESCE(s2.SequenceProtectTypeNx,0) <> 4 THEN 1 
            ELSE 0 
        END as IsTarget,
        COALESCE(s2.SequenceProtectTypeNx,0) as ProtectType,
        COALESCE(s2.SequenceNum,-1) as SequenceNum
    FROM TreeNodeData t1
    LEFT JOIN TreeNodeData t2 ON t1.NodeId = t2.ReplacedNodeID
    LEFT OUTER JOIN Sequences s2 ON t2.SequenceInGuid = s2.SequenceNx
    WHERE COALESCE(t1.FilePath, '') <> ''

    UNION ALL

    -- Рекурсивная часть: продолжаем только если еще не нашли целевую замену
    SELECT 
        rc.OriginalNodeId,
        t.NodeId as ReplacementNodeId,
        rc.Level + 1,
        CASE 
            WHEN COALESCE(s.SequenceProtectTypeNx,0) <> 4 THEN 1 
            ELSE 0 
        END as IsTarget,
        COALESCE(s.SequenceProtectTypeNx,0) as ProtectType,
        COALESCE(s.SequenceNum,-1) as SequenceNum
    FROM ReplacementChain rc
    JOIN TreeNodeData t ON rc.ReplacementNodeId = t.ReplacedNodeID
    LEFT OUTER JOIN Sequences s ON t.SequenceInGuid = s.SequenceNx
    WHERE rc.IsTarget = 0  -- Продолжаем только если еще не нашли замену с нужным условием
),
FirstTargetReplacement AS (
    -- Выбираем первую подходящую замену для каждого OriginalNodeId
    SELECT 
        OriginalNodeId,
        ReplacementNodeId,
        Level
    FROM (
        SELECT 
            OriginalNodeId,
            ReplacementNodeId,
            Level,
            ProtectType,
            SequenceNum,
            ROW_NUMBER() OVER (
                PARTITION BY OriginalNodeId 
                ORDER BY Level,
                         CASE WHEN ProtectType IN (1,2,3,5) THEN 0 ELSE 1 END,
                         SequenceNum DESC,
                         ReplacementNodeId DESC
            ) as rn
        FROM ReplacementChain
        WHERE IsTarget = 1
    ) ranked
    WHERE rn = 1
)
-- Финальный результат
SELECT 
    t.NodeId as OriginalNodeId,
    fr.ReplacementNodeId as FirstNotRejectedNodeId
FROM TreeNodeData t
LEFT JOIN FirstTargetReplacement fr ON t.NodeId = fr.OriginalNodeId
WHERE COALESCE(t.FilePath, '') <> ''
ORDER BY t.NodeId, fr.ReplacementNodeId;
"

    ''' <summary>
    ''' Same walk as v_ReplacementFirstNotRejectedNodeIds, but without keeping only rn = 1, so each
    ''' branch of a chain gives its own first match. qExportXML joins it backwards, finding the
    ''' originals whose match is a given node.
    ''' </summary>
    Public Const v_ReplacementAllFirstNotRejectedNodeIdsInit As String = "
WITH RECURSIVE ReplacementChain AS (
    -- Базовый случай: берем все строки и их прямые замены
    SELECT 
        t1.NodeId as OriginalNodeId,
        t2.NodeId as ReplacementNodeId,
        1 as Level,
        CASE 
            WHEN COALESCE(s2.SequenceProtectTypeNx,0) <> 4 THEN 1 
            ELSE 0 
        END as IsTarget
    FROM TreeNodeData t1
    LEFT JOIN TreeNodeData t2 ON t1.NodeId = t2.ReplacedNodeID
    LEFT OUTER JOIN Sequences s2 ON t2.SequenceInGuid = s2.SequenceNx
    WHERE COALESCE(t1.FilePath, '') <> ''

    UNION ALL

    -- Рекурсивная часть: продолжаем только если еще не нашли целевую замену
    SELECT 
        rc.OriginalNodeId,
        t.NodeId as ReplacementNodeId,
        rc.Level + 1,
        CASE 
            WHEN COALESCE(s.SequenceProtectTypeNx,0) <> 4 THEN 1 
            ELSE 0 
        END as IsTarget
    FROM ReplacementChain rc
    JOIN TreeNodeData t ON rc.ReplacementNodeId = t.ReplacedNodeID
    LEFT OUTER JOIN Sequences s ON t.SequenceInGuid = s.SequenceNx
    WHERE rc.IsTarget = 0  -- Продолжаем только если еще не нашли замену с нужным условием
),
FirstTargetReplacement AS (
    -- Выбираем первую подходящую замену для каждого OriginalNodeId
    SELECT 
        OriginalNodeId,
        ReplacementNodeId,
        Level
    FROM (
        SELECT 
            OriginalNodeId,
            ReplacementNodeId,
            Level,
            ROW_NUMBER() OVER (
                PARTITION BY OriginalNodeId 
                ORDER BY Level
            ) as rn
        FROM ReplacementChain
        WHERE IsTarget = 1
    ) ranked
--    WHERE rn = 1
)
-- Финальный результат
SELECT 
    t.NodeId as OriginalNodeId,
    fr.ReplacementNodeId as FirstNotRejectedNodeId
FROM TreeNodeData t
LEFT JOIN FirstTargetReplacement fr ON t.NodeId = fr.OriginalNodeId
WHERE COALESCE(t.FilePath, '') <> ''
ORDER BY t.NodeId, fr.ReplacementNodeId;
"

    Public Const v_getNodeVersion As String = "
WITH RECURSIVE Ancestors AS (
    -- Базовый случай: начинаем с указанного узла и его прямого родителя
    SELECT 
        t.NodeId,
        t.ReplacedNodeID AS ParentId,
        1 AS Generation,
        CASE WHEN COALESCE(s.SequenceProtectTypeNx, 0) <> 4 THEN 1 ELSE 0 END AS CountedAncestor
    FROM 
        TreeNodeData t
    LEFT JOIN 
        Sequences s ON t.SequenceInGuid = s.SequenceNx
    WHERE 
        t.NodeId = @nodeIdParam
        AND COALESCE(t.ReplacedNodeID, '') <> ''
    
    UNION ALL
    
    -- Рекурсивный случай: идем по цепочке родителей
    SELECT 
        a.NodeId,
        t.ReplacedNodeID AS ParentId,
        a.Generation + 1,
        a.CountedAncestor + CASE WHEN COALESCE(s.SequenceProtectTypeNx, 0) <> 4 THEN 1 ELSE 0 END
    FROM 
        Ancestors a
    JOIN 
        TreeNodeData t ON a.ParentId = t.NodeId
    LEFT JOIN 
        Sequences s ON t.SequenceInGuid = s.SequenceNx
    WHERE 
        COALESCE(t.ReplacedNodeID, '') <> ''
)

-- Финальный запрос для конкретного NodeId
SELECT 
    COALESCE(MAX(a.CountedAncestor), 0) AS CountedAncestorGenerations
FROM 
    Ancestors a;"


    ''' <summary>
    ''' The Old_ and New_ columns mirror TreeNodeData. A column added there must also be added here
    ''' and in all three triggers, or it goes unlogged.
    ''' </summary>
    Public Const TreeNodeData_Log_Init As String = "
    CREATE TABLE IF NOT EXISTS 'TreeNodeData_Log' (
    'LogID' INTEGER PRIMARY KEY AUTOINCREMENT,
    'OperationType' TEXT NOT NULL, -- 'INSERT', 'UPDATE', 'DELETE'
    'LogTimestamp' TEXT NOT NULL DEFAULT (datetime('now', 'localtime')), -- Время записи лога
    'Original_ID' INTEGER, -- ID из TreeNodeData

    -- Старые значения (NULL для INSERT)
    'Old_ImageIndex' INTEGER,
    'Old_SelectedImageIndex' INTEGER,
    'Old_FileName' TEXT,
    'Old_MainNodeID' TEXT,
    'Old_CheckBoxEnabled' INTEGER,
    'Old_CheckBoxVisible' INTEGER,
    'Old_Checked' INTEGER,
    'Old_IsExpanded' INTEGER,
    'Old_MainDrugRegistrationDocCode' TEXT,
    'Old_MainCountryCode' TEXT,
    'Old_Index' INTEGER,
    'Old_Level' INTEGER,
    'Old_MainCTDNum' TEXT,
    'Old_OtdNumber' TEXT,
    'Old_EaesDocCode' TEXT,
    'Old_EaesFolderName' TEXT,
    'Old_FilePath' TEXT,
    'Old_MD5LikeHash' TEXT,
    'Old_DossierAddDate' TEXT,
    'Old_Attributes' TEXT,
    'Old_MohSubmitDate' TEXT,
    'Old_MohSubmitNumber' TEXT,
    'Old_LinkedFileHash' TEXT,
    'Old_FileOperationType' TEXT,
    'Old_DeleteSubmitDate' TEXT,
    'Old_DeleteSubmitNumber' TEXT,
    'Old_DossierFileId' TEXT,
    'Old_InclusionDecisionDate' TEXT,
    'Old_ExclusionDecisionDate' TEXT,
    'Old_InclusionDecisionType' TEXT,
    'Old_ExclusionDecisionType' TEXT,
    'Old_NodeId' TEXT,
    'Old_AttributeType' TEXT,
    'Old_OriginalSectionName' TEXT,
    'Old_SubmissionProtectType' TEXT,
    'Old_ExclusionProtectType' TEXT,
    'Old_FileType' TEXT,
    'Old_Status' TEXT,
    'Old_SequenceInShow' TEXT,
    'Old_SequenceExShow' TEXT,
    'Old_PagesCount' TEXT,
    'Old_FileSize' TEXT,
    'Old_Sha1Hash' TEXT,
    'Old_Sha256Hash' TEXT,
    'Old_DigitalSignature' TEXT,
    'Old_Md5Hash' TEXT,
    'Old_SignatureMd5Hash' TEXT,
    'Old_OriginalFilePath' TEXT,
    'Old_AttributeNm' TEXT,
    'Old_AttributeMnf' TEXT,
    'Old_DrugProductName' TEXT,
    'Old_ActiveSubstanceName' TEXT,
    'Old_AuxiliarySubstanceName' TEXT,
    'Old_IndicationText' TEXT,
    'Old_SequenceInGuid' TEXT,
    'Old_SequenceExGuid' TEXT,
    'Old_ReplacedNodeID' TEXT,

    -- Новые значения (NULL для DELETE)
    'New_ImageIndex' INTEGER,
    'New_SelectedImageIndex' INTEGER,
    'New_FileName' TEXT,
    'New_MainNodeID' TEXT,
    'New_CheckBoxEnabled' INTEGER,
    'New_CheckBoxVisible' INTEGER,
    'New_Checked' INTEGER,
    'New_IsExpanded' INTEGER,
    'New_MainDrugRegistrationDocCode' TEXT,
    'New_MainCountryCode' TEXT,
    'New_Index' INTEGER,
    'New_Level' INTEGER,
    'New_MainCTDNum' TEXT,
    'New_OtdNumber' TEXT,
    'New_EaesDocCode' TEXT,
    'New_EaesFolderName' TEXT,
    'New_FilePath' TEXT,
    'New_MD5LikeHash' TEXT,
    'New_DossierAddDate' TEXT,
    'New_Attributes' TEXT,
    'New_MohSubmitDate' TEXT,
    'New_MohSubmitNumber' TEXT,
    'New_LinkedFileHash' TEXT,
    'New_FileOperationType' TEXT,
    'New_DeleteSubmitDate' TEXT,
    'New_DeleteSubmitNumber' TEXT,
    'New_DossierFileId' TEXT,
    'New_InclusionDecisionDate' TEXT,
    'New_ExclusionDecisionDate' TEXT,
    'New_InclusionDecisionType' TEXT,
    'New_ExclusionDecisionType' TEXT,
    'New_NodeId' TEXT,
    'New_AttributeType' TEXT,
    'New_OriginalSectionName' TEXT,
    'New_SubmissionProtectType' TEXT,
    'New_ExclusionProtectType' TEXT,
    'New_FileType' TEXT,
    'New_Status' TEXT,
    'New_SequenceInShow' TEXT,
    'New_SequenceExShow' TEXT,
    'New_PagesCount' TEXT,
    'New_FileSize' TEXT,
    'New_Sha1Hash' TEXT,
    'New_Sha256Hash' TEXT,
    'New_DigitalSignature' TEXT,
    'New_Md5Hash' TEXT,
    'New_SignatureMd5Hash' TEXT,
    'New_OriginalFilePath' TEXT,
    'New_AttributeNm' TEXT,
    'New_AttributeMnf' TEXT,
    'New_DrugProductName' TEXT,
    'New_ActiveSubstanceName' TEXT,
    'New_AuxiliarySubstanceName' TEXT,
    'New_IndicationText' TEXT,
    'New_SequenceInGuid' TEXT,
    'New_SequenceExGuid' TEXT,
    'New_ReplacedNodeID' TEXT,
    'ChangedColumns' TEXT
);"
    ''' <summary>
    ''' Index and Level are quoted because both are SQL keywords.
    ''' </summary>
    Public Const trg_TreeNodeData_Insert_Log_Init As String = "
 CREATE TRIGGER IF NOT EXISTS trg_TreeNodeData_Insert_Log
AFTER INSERT ON TreeNodeData
FOR EACH ROW
BEGIN
    INSERT INTO TreeNodeData_Log (
        OperationType, Original_ID,
        -- Новые значения
        New_ImageIndex, New_SelectedImageIndex, New_FileName, New_MainNodeID, New_CheckBoxEnabled,
        New_CheckBoxVisible, New_Checked, New_IsExpanded, New_MainDrugRegistrationDocCode, New_MainCountryCode,
        New_Index, New_Level, New_MainCTDNum, New_OtdNumber, New_EaesDocCode, New_EaesFolderName, New_FilePath,
        New_MD5LikeHash, New_DossierAddDate, New_Attributes, New_MohSubmitDate, New_MohSubmitNumber,
        New_LinkedFileHash, New_FileOperationType, New_DeleteSubmitDate, New_DeleteSubmitNumber, New_DossierFileId,
        New_InclusionDecisionDate, New_ExclusionDecisionDate, New_InclusionDecisionType, New_ExclusionDecisionType,
        New_NodeId, New_AttributeType, New_OriginalSectionName, New_SubmissionProtectType, New_ExclusionProtectType,
        New_FileType, New_Status, New_SequenceInShow, New_SequenceExShow, New_PagesCount, New_FileSize,
        New_Sha1Hash, New_Sha256Hash, New_DigitalSignature, New_Md5Hash, New_SignatureMd5Hash,
        New_OriginalFilePath, New_AttributeNm, New_AttributeMnf, New_DrugProductName, New_ActiveSubstanceName,
        New_AuxiliarySubstanceName, New_IndicationText, New_SequenceInGuid, New_SequenceExGuid, New_ReplacedNodeID
    )
    VALUES (
        'INSERT', NEW.ID,
        -- Новые значения из NEW
        NEW.ImageIndex, NEW.SelectedImageIndex, NEW.FileName, NEW.MainNodeID, NEW.CheckBoxEnabled,
        NEW.CheckBoxVisible, NEW.Checked, NEW.IsExpanded, NEW.MainDrugRegistrationDocCode, NEW.MainCountryCode,
        NEW.'Index', NEW.'Level', NEW.MainCTDNum, NEW.OtdNumber, NEW.EaesDocCode, NEW.EaesFolderName, NEW.FilePath,
        NEW.MD5LikeHash, NEW.DossierAddDate, NEW.Attributes, NEW.MohSubmitDate, NEW.MohSubmitNumber,
        NEW.LinkedFileHash, NEW.FileOperationType, NEW.DeleteSubmitDate, NEW.DeleteSubmitNumber, NEW.DossierFileId,
        NEW.InclusionDecisionDate, NEW.ExclusionDecisionDate, NEW.InclusionDecisionType, NEW.ExclusionDecisionType,
        NEW.NodeId, NEW.AttributeType, NEW.OriginalSectionName, NEW.SubmissionProtectType, NEW.ExclusionProtectType,
        NEW.FileType, NEW.Status, NEW.SequenceInShow, NEW.SequenceExShow, NEW.PagesCount, NEW.FileSize,
        NEW.Sha1Hash, NEW.Sha256Hash, NEW.DigitalSignature, NEW.Md5Hash, NEW.SignatureMd5Hash,
        NEW.OriginalFilePath, NEW.AttributeNm, NEW.AttributeMnf, NEW.DrugProductName, NEW.ActiveSubstanceName,
        NEW.AuxiliarySubstanceName, NEW.IndicationText, NEW.SequenceInGuid, NEW.SequenceExGuid, NEW.ReplacedNodeID
    );
END;
 "

    ''' <summary>
    ''' Logs the removed row's old values; the New_ columns and ChangedColumns stay NULL.
    ''' </summary>
    Public Const trg_TreeNodeData_Delete_Log_Init As String = "
 CREATE TRIGGER IF NOT EXISTS trg_TreeNodeData_Delete_Log
AFTER DELETE ON TreeNodeData
FOR EACH ROW
BEGIN
    INSERT INTO TreeNodeData_Log (
        OperationType, Original_ID,
        -- Старые значения
        Old_ImageIndex, Old_SelectedImageIndex, Old_FileName, Old_MainNodeID, Old_CheckBoxEnabled,
        Old_CheckBoxVisible, Old_Checked, Old_IsExpanded, Old_MainDrugRegistrationDocCode, Old_MainCountryCode,
        Old_Index, Old_Level, Old_MainCTDNum, Old_OtdNumber, Old_EaesDocCode, Old_EaesFolderName, Old_FilePath,
        Old_MD5LikeHash, Old_DossierAddDate, Old_Attributes, Old_MohSubmitDate, Old_MohSubmitNumber,
        Old_LinkedFileHash, Old_FileOperationType, Old_DeleteSubmitDate, Old_DeleteSubmitNumber, Old_DossierFileId,
        Old_InclusionDecisionDate, Old_ExclusionDecisionDate, Old_InclusionDecisionType, Old_ExclusionDecisionType,
        Old_NodeId, Old_AttributeType, Old_OriginalSectionName, Old_SubmissionProtectType, Old_ExclusionProtectType,
        Old_FileType, Old_Status, Old_SequenceInShow, Old_SequenceExShow, Old_PagesCount, Old_FileSize,
        Old_Sha1Hash, Old_Sha256Hash, Old_DigitalSignature, Old_Md5Hash, Old_SignatureMd5Hash,
        Old_OriginalFilePath, Old_AttributeNm, Old_AttributeMnf, Old_DrugProductName, Old_ActiveSubstanceName,
        Old_AuxiliarySubstanceName, Old_IndicationText, Old_SequenceInGuid, Old_SequenceExGuid, Old_ReplacedNodeID
    )
    VALUES (
        'DELETE', OLD.ID,
        -- Старые значения из OLD
        OLD.ImageIndex, OLD.SelectedImageIndex, OLD.FileName, OLD.MainNodeID, OLD.CheckBoxEnabled,
        OLD.CheckBoxVisible, OLD.Checked, OLD.IsExpanded, OLD.MainDrugRegistrationDocCode, OLD.MainCountryCode,
        OLD.'Index', OLD.'Level', OLD.MainCTDNum, OLD.OtdNumber, OLD.EaesDocCode, OLD.EaesFolderName, OLD.FilePath,
        OLD.MD5LikeHash, OLD.DossierAddDate, OLD.Attributes, OLD.MohSubmitDate, OLD.MohSubmitNumber,
        OLD.LinkedFileHash, OLD.FileOperationType, OLD.DeleteSubmitDate, OLD.DeleteSubmitNumber, OLD.DossierFileId,
        OLD.InclusionDecisionDate, OLD.ExclusionDecisionDate, OLD.InclusionDecisionType, OLD.ExclusionDecisionType,
        OLD.NodeId, OLD.AttributeType, OLD.OriginalSectionName, OLD.SubmissionProtectType, OLD.ExclusionProtectType,
        OLD.FileType, OLD.Status, OLD.SequenceInShow, OLD.SequenceExShow, OLD.PagesCount, OLD.FileSize,
        OLD.Sha1Hash, OLD.Sha256Hash, OLD.DigitalSignature, OLD.Md5Hash, OLD.SignatureMd5Hash,
        OLD.OriginalFilePath, OLD.AttributeNm, OLD.AttributeMnf, OLD.DrugProductName, OLD.ActiveSubstanceName,
        OLD.AuxiliarySubstanceName, OLD.IndicationText, OLD.SequenceInGuid, OLD.SequenceExGuid, OLD.ReplacedNodeID
     );
END;
 "
    ''' <summary>
    ''' There is no IF NOT EXISTS, so creating it twice fails. The WHEN list leaves out
    ''' CheckBoxEnabled, CheckBoxVisible, Checked and IsExpanded, so changing only those writes no
    ''' log row. When another column changes, they are still listed in ChangedColumns. IS NOT treats
    ''' NULL to value as a change. trim(..., ',') strips the trailing comma, so 'FileName,Status,'
    ''' becomes 'FileName,Status'.
    ''' </summary>
    Public Const trg_TreeNodeData_Update_Log_Init As String = "
 CREATE TRIGGER trg_TreeNodeData_Update_Log
AFTER UPDATE ON TreeNodeData
FOR EACH ROW
WHEN -- Эта часть ОЧЕНЬ ВАЖНА - проверяем, изменилось ли ХОТЯ БЫ ОДНО поле
    OLD.ImageIndex IS NOT NEW.ImageIndex OR
    OLD.SelectedImageIndex IS NOT NEW.SelectedImageIndex OR
    OLD.FileName IS NOT NEW.FileName OR
    OLD.MainNodeID IS NOT NEW.MainNodeID OR
    -- OLD.CheckBoxEnabled IS NOT NEW.CheckBoxEnabled OR
    -- OLD.CheckBoxVisible IS NOT NEW.CheckBoxVisible OR
    -- OLD.Checked IS NOT NEW.Checked OR
    -- OLD.IsExpanded IS NOT NEW.IsExpanded OR
    OLD.MainDrugRegistrationDocCode IS NOT NEW.MainDrugRegistrationDocCode OR
    OLD.MainCountryCode IS NOT NEW.MainCountryCode OR
    OLD.'Index' IS NOT NEW.'Index' OR
    OLD.'Level' IS NOT NEW.'Level' OR
    OLD.MainCTDNum IS NOT NEW.MainCTDNum OR
    OLD.OtdNumber IS NOT NEW.OtdNumber OR
    OLD.EaesDocCode IS NOT NEW.EaesDocCode OR
    OLD.EaesFolderName IS NOT NEW.EaesFolderName OR
    OLD.FilePath IS NOT NEW.FilePath OR
    OLD.MD5LikeHash IS NOT NEW.MD5LikeHash OR
    OLD.DossierAddDate IS NOT NEW.DossierAddDate OR
    OLD.Attributes IS NOT NEW.Attributes OR
    OLD.MohSubmitDate IS NOT NEW.MohSubmitDate OR
    OLD.MohSubmitNumber IS NOT NEW.MohSubmitNumber OR
    OLD.LinkedFileHash IS NOT NEW.LinkedFileHash OR
    OLD.FileOperationType IS NOT NEW.FileOperationType OR
    OLD.DeleteSubmitDate IS NOT NEW.DeleteSubmitDate OR
    OLD.DeleteSubmitNumber IS NOT NEW.DeleteSubmitNumber OR
    OLD.DossierFileId IS NOT NEW.DossierFileId OR
    OLD.InclusionDecisionDate IS NOT NEW.InclusionDecisionDate OR
    OLD.ExclusionDecisionDate IS NOT NEW.ExclusionDecisionDate OR
    OLD.InclusionDecisionType IS NOT NEW.InclusionDecisionType OR
    OLD.ExclusionDecisionType IS NOT NEW.ExclusionDecisionType OR
    OLD.NodeId IS NOT NEW.NodeId OR
    OLD.AttributeType IS NOT NEW.AttributeType OR
    OLD.OriginalSectionName IS NOT NEW.OriginalSectionName OR
    OLD.SubmissionProtectType IS NOT NEW.SubmissionProtectType OR
    OLD.ExclusionProtectType IS NOT NEW.ExclusionProtectType OR
    OLD.FileType IS NOT NEW.FileType OR
    OLD.Status IS NOT NEW.Status OR
    OLD.SequenceInShow IS NOT NEW.SequenceInShow OR
    OLD.SequenceExShow IS NOT NEW.SequenceExShow OR
    OLD.PagesCount IS NOT NEW.PagesCount OR
    OLD.FileSize IS NOT NEW.FileSize OR
    OLD.Sha1Hash IS NOT NEW.Sha1Hash OR
    OLD.Sha256Hash IS NOT NEW.Sha256Hash OR
    OLD.DigitalSignature IS NOT NEW.DigitalSignature OR
    OLD.Md5Hash IS NOT NEW.Md5Hash OR
    OLD.SignatureMd5Hash IS NOT NEW.SignatureMd5Hash OR
    OLD.OriginalFilePath IS NOT NEW.OriginalFilePath OR
    OLD.AttributeNm IS NOT NEW.AttributeNm OR
    OLD.AttributeMnf IS NOT NEW.AttributeMnf OR
    OLD.DrugProductName IS NOT NEW.DrugProductName OR
    OLD.ActiveSubstanceName IS NOT NEW.ActiveSubstanceName OR
    OLD.AuxiliarySubstanceName IS NOT NEW.AuxiliarySubstanceName OR
    OLD.IndicationText IS NOT NEW.IndicationText OR
    OLD.SequenceInGuid IS NOT NEW.SequenceInGuid OR
    OLD.SequenceExGuid IS NOT NEW.SequenceExGuid OR
    OLD.ReplacedNodeID IS NOT NEW.ReplacedNodeID
BEGIN
    INSERT INTO TreeNodeData_Log (
        OperationType, Original_ID, ChangedColumns, -- Добавили ChangedColumns
        -- Старые значения...
        Old_ImageIndex, Old_SelectedImageIndex, Old_FileName, Old_MainNodeID, Old_CheckBoxEnabled,
        Old_CheckBoxVisible, Old_Checked, Old_IsExpanded, Old_MainDrugRegistrationDocCode, Old_MainCountryCode,
        Old_Index, Old_Level, Old_MainCTDNum, Old_OtdNumber, Old_EaesDocCode, Old_EaesFolderName, Old_FilePath,
        Old_MD5LikeHash, Old_DossierAddDate, Old_Attributes, Old_MohSubmitDate, Old_MohSubmitNumber,
        Old_LinkedFileHash, Old_FileOperationType, Old_DeleteSubmitDate, Old_DeleteSubmitNumber, Old_DossierFileId,
        Old_InclusionDecisionDate, Old_ExclusionDecisionDate, Old_InclusionDecisionType, Old_ExclusionDecisionType,
        Old_NodeId, Old_AttributeType, Old_OriginalSectionName, Old_SubmissionProtectType, Old_ExclusionProtectType,
        Old_FileType, Old_Status, Old_SequenceInShow, Old_SequenceExShow, Old_PagesCount, Old_FileSize,
        Old_Sha1Hash, Old_Sha256Hash, Old_DigitalSignature, Old_Md5Hash, Old_SignatureMd5Hash,
        Old_OriginalFilePath, Old_AttributeNm, Old_AttributeMnf, Old_DrugProductName, Old_ActiveSubstanceName,
        Old_AuxiliarySubstanceName, Old_IndicationText, Old_SequenceInGuid, Old_SequenceExGuid, Old_ReplacedNodeID,
        -- Новые значения...
        New_ImageIndex, New_SelectedImageIndex, New_FileName, New_MainNodeID, New_CheckBoxEnabled,
        New_CheckBoxVisible, New_Checked, New_IsExpanded, New_MainDrugRegistrationDocCode, New_MainCountryCode,
        New_Index, New_Level, New_MainCTDNum, New_OtdNumber, New_EaesDocCode, New_EaesFolderName, New_FilePath,
        New_MD5LikeHash, New_DossierAddDate, New_Attributes, New_MohSubmitDate, New_MohSubmitNumber,
        New_LinkedFileHash, New_FileOperationType, New_DeleteSubmitDate, New_DeleteSubmitNumber, New_DossierFileId,
        New_InclusionDecisionDate, New_ExclusionDecisionDate, New_InclusionDecisionType, New_ExclusionDecisionType,
        New_NodeId, New_AttributeType, New_OriginalSectionName, New_SubmissionProtectType, New_ExclusionProtectType,
        New_FileType, New_Status, New_SequenceInShow, New_SequenceExShow, New_PagesCount, New_FileSize,
        New_Sha1Hash, New_Sha256Hash, New_DigitalSignature, New_Md5Hash, New_SignatureMd5Hash,
        New_OriginalFilePath, New_AttributeNm, New_AttributeMnf, New_DrugProductName, New_ActiveSubstanceName,
        New_AuxiliarySubstanceName, New_IndicationText, New_SequenceInGuid, New_SequenceExGuid, New_ReplacedNodeID
    )
    VALUES (
        'UPDATE', OLD.ID,
        -- Формируем строку ChangedColumns
        trim(
           CASE WHEN OLD.ImageIndex IS NOT NEW.ImageIndex THEN 'ImageIndex,' ELSE '' END ||
           CASE WHEN OLD.SelectedImageIndex IS NOT NEW.SelectedImageIndex THEN 'SelectedImageIndex,' ELSE '' END ||
           CASE WHEN OLD.FileName IS NOT NEW.FileName THEN 'FileName,' ELSE '' END ||
           CASE WHEN OLD.MainNodeID IS NOT NEW.MainNodeID THEN 'MainNodeID,' ELSE '' END ||
           CASE WHEN OLD.CheckBoxEnabled IS NOT NEW.CheckBoxEnabled THEN 'CheckBoxEnabled,' ELSE '' END ||
           CASE WHEN OLD.CheckBoxVisible IS NOT NEW.CheckBoxVisible THEN 'CheckBoxVisible,' ELSE '' END ||
           CASE WHEN OLD.Checked IS NOT NEW.Checked THEN 'Checked,' ELSE '' END ||
           CASE WHEN OLD.IsExpanded IS NOT NEW.IsExpanded THEN 'IsExpanded,' ELSE '' END ||
           CASE WHEN OLD.MainDrugRegistrationDocCode IS NOT NEW.MainDrugRegistrationDocCode THEN 'MainDrugRegistrationDocCode,' ELSE '' END ||
           CASE WHEN OLD.MainCountryCode IS NOT NEW.MainCountryCode THEN 'MainCountryCode,' ELSE '' END ||
           CASE WHEN OLD.'Index' IS NOT NEW.'Index' THEN 'Index,' ELSE '' END ||
           CASE WHEN OLD.'Level' IS NOT NEW.'Level' THEN 'Level,' ELSE '' END ||
           CASE WHEN OLD.MainCTDNum IS NOT NEW.MainCTDNum THEN 'MainCTDNum,' ELSE '' END ||
           CASE WHEN OLD.OtdNumber IS NOT NEW.OtdNumber THEN 'OtdNumber,' ELSE '' END ||
           CASE WHEN OLD.EaesDocCode IS NOT NEW.EaesDocCode THEN 'EaesDocCode,' ELSE '' END ||
           CASE WHEN OLD.EaesFolderName IS NOT NEW.EaesFolderName THEN 'EaesFolderName,' ELSE '' END ||
           CASE WHEN OLD.FilePath IS NOT NEW.FilePath THEN 'FilePath,' ELSE '' END ||
           CASE WHEN OLD.MD5LikeHash IS NOT NEW.MD5LikeHash THEN 'MD5LikeHash,' ELSE '' END ||
           CASE WHEN OLD.DossierAddDate IS NOT NEW.DossierAddDate THEN 'DossierAddDate,' ELSE '' END ||
           CASE WHEN OLD.Attributes IS NOT NEW.Attributes THEN 'Attributes,' ELSE '' END ||
           CASE WHEN OLD.MohSubmitDate IS NOT NEW.MohSubmitDate THEN 'MohSubmitDate,' ELSE '' END ||
           CASE WHEN OLD.MohSubmitNumber IS NOT NEW.MohSubmitNumber THEN 'MohSubmitNumber,' ELSE '' END ||
           CASE WHEN OLD.LinkedFileHash IS NOT NEW.LinkedFileHash THEN 'LinkedFileHash,' ELSE '' END ||
           CASE WHEN OLD.FileOperationType IS NOT NEW.FileOperationType THEN 'FileOperationType,' ELSE '' END ||
           CASE WHEN OLD.DeleteSubmitDate IS NOT NEW.DeleteSubmitDate THEN 'DeleteSubmitDate,' ELSE '' END ||
           CASE WHEN OLD.DeleteSubmitNumber IS NOT NEW.DeleteSubmitNumber THEN 'DeleteSubmitNumber,' ELSE '' END ||
           CASE WHEN OLD.DossierFileId IS NOT NEW.DossierFileId THEN 'DossierFileId,' ELSE '' END ||
           CASE WHEN OLD.InclusionDecisionDate IS NOT NEW.InclusionDecisionDate THEN 'InclusionDecisionDate,' ELSE '' END ||
           CASE WHEN OLD.ExclusionDecisionDate IS NOT NEW.ExclusionDecisionDate THEN 'ExclusionDecisionDate,' ELSE '' END ||
           CASE WHEN OLD.InclusionDecisionType IS NOT NEW.InclusionDecisionType THEN 'InclusionDecisionType,' ELSE '' END ||
           CASE WHEN OLD.ExclusionDecisionType IS NOT NEW.ExclusionDecisionType THEN 'ExclusionDecisionType,' ELSE '' END ||
           CASE WHEN OLD.NodeId IS NOT NEW.NodeId THEN 'NodeId,' ELSE '' END ||
           CASE WHEN OLD.AttributeType IS NOT NEW.AttributeType THEN 'AttributeType,' ELSE '' END ||
           CASE WHEN OLD.OriginalSectionName IS NOT NEW.OriginalSectionName THEN 'OriginalSectionName,' ELSE '' END ||
           CASE WHEN OLD.SubmissionProtectType IS NOT NEW.SubmissionProtectType THEN 'SubmissionProtectType,' ELSE '' END ||
           CASE WHEN OLD.ExclusionProtectType IS NOT NEW.ExclusionProtectType THEN 'ExclusionProtectType,' ELSE '' END ||
           CASE WHEN OLD.FileType IS NOT NEW.FileType THEN 'FileType,' ELSE '' END ||
           CASE WHEN OLD.Status IS NOT NEW.Status THEN 'Status,' ELSE '' END ||
           CASE WHEN OLD.SequenceInShow IS NOT NEW.SequenceInShow THEN 'SequenceInShow,' ELSE '' END ||
           CASE WHEN OLD.SequenceExShow IS NOT NEW.SequenceExShow THEN 'SequenceExShow,' ELSE '' END ||
           CASE WHEN OLD.PagesCount IS NOT NEW.PagesCount THEN 'PagesCount,' ELSE '' END ||
           CASE WHEN OLD.FileSize IS NOT NEW.FileSize THEN 'FileSize,' ELSE '' END ||
           CASE WHEN OLD.Sha1Hash IS NOT NEW.Sha1Hash THEN 'Sha1Hash,' ELSE '' END ||
           CASE WHEN OLD.Sha256Hash IS NOT NEW.Sha256Hash THEN 'Sha256Hash,' ELSE '' END ||
           CASE WHEN OLD.DigitalSignature IS NOT NEW.DigitalSignature THEN 'DigitalSignature,' ELSE '' END ||
           CASE WHEN OLD.Md5Hash IS NOT NEW.Md5Hash THEN 'Md5Hash,' ELSE '' END ||
           CASE WHEN OLD.SignatureMd5Hash IS NOT NEW.SignatureMd5Hash THEN 'SignatureMd5Hash,' ELSE '' END ||
           CASE WHEN OLD.OriginalFilePath IS NOT NEW.OriginalFilePath THEN 'OriginalFilePath,' ELSE '' END ||
           CASE WHEN OLD.AttributeNm IS NOT NEW.AttributeNm THEN 'AttributeNm,' ELSE '' END ||
           CASE WHEN OLD.AttributeMnf IS NOT NEW.AttributeMnf THEN 'AttributeMnf,' ELSE '' END ||
           CASE WHEN OLD.DrugProductName IS NOT NEW.DrugProductName THEN 'DrugProductName,' ELSE '' END ||
           CASE WHEN OLD.ActiveSubstanceName IS NOT NEW.ActiveSubstanceName THEN 'ActiveSubstanceName,' ELSE '' END ||
           CASE WHEN OLD.AuxiliarySubstanceName IS NOT NEW.AuxiliarySubstanceName THEN 'AuxiliarySubstanceName,' ELSE '' END ||
           CASE WHEN OLD.IndicationText IS NOT NEW.IndicationText THEN 'IndicationText,' ELSE '' END ||
           CASE WHEN OLD.SequenceInGuid IS NOT NEW.SequenceInGuid THEN 'SequenceInGuid,' ELSE '' END ||
           CASE WHEN OLD.SequenceExGuid IS NOT NEW.SequenceExGuid THEN 'SequenceExGuid,' ELSE '' END ||
           CASE WHEN OLD.ReplacedNodeID IS NOT NEW.ReplacedNodeID THEN 'ReplacedNodeID,' ELSE '' END
        , ','), -- Конец trim() - удаляет последнюю запятую
        -- Старые значения...
        OLD.ImageIndex, OLD.SelectedImageIndex, OLD.FileName, OLD.MainNodeID, OLD.CheckBoxEnabled, OLD.CheckBoxVisible, OLD.Checked, OLD.IsExpanded, OLD.MainDrugRegistrationDocCode, OLD.MainCountryCode, OLD.'Index', OLD.'Level', OLD.MainCTDNum, OLD.OtdNumber, OLD.EaesDocCode, OLD.EaesFolderName, OLD.FilePath, OLD.MD5LikeHash, OLD.DossierAddDate, OLD.Attributes, OLD.MohSubmitDate, OLD.MohSubmitNumber, OLD.LinkedFileHash, OLD.FileOperationType, OLD.DeleteSubmitDate, OLD.DeleteSubmitNumber, OLD.DossierFileId, OLD.InclusionDecisionDate, OLD.ExclusionDecisionDate, OLD.InclusionDecisionType, OLD.ExclusionDecisionType, OLD.NodeId, OLD.AttributeType, OLD.OriginalSectionName, OLD.SubmissionProtectType, OLD.ExclusionProtectType, OLD.FileType, OLD.Status, OLD.SequenceInShow, OLD.SequenceExShow, OLD.PagesCount, OLD.FileSize, OLD.Sha1Hash, OLD.Sha256Hash, OLD.DigitalSignature, OLD.Md5Hash, OLD.SignatureMd5Hash, OLD.OriginalFilePath, OLD.AttributeNm, OLD.AttributeMnf, OLD.DrugProductName, OLD.ActiveSubstanceName, OLD.AuxiliarySubstanceName, OLD.IndicationText, OLD.SequenceInGuid, OLD.SequenceExGuid, OLD.ReplacedNodeID,
        -- Новые значения...
        NEW.ImageIndex, NEW.SelectedImageIndex, NEW.FileName, NEW.MainNodeID, NEW.CheckBoxEnabled, NEW.CheckBoxVisible, NEW.Checked, NEW.IsExpanded, NEW.MainDrugRegistrationDocCode, NEW.MainCountryCode, NEW.'Index', NEW.'Level', NEW.MainCTDNum, NEW.OtdNumber, NEW.EaesDocCode, NEW.EaesFolderName, NEW.FilePath, NEW.MD5LikeHash, NEW.DossierAddDate, NEW.Attributes, NEW.MohSubmitDate, NEW.MohSubmitNumber, NEW.LinkedFileHash, NEW.FileOperationType, NEW.DeleteSubmitDate, NEW.DeleteSubmitNumber, NEW.DossierFileId, NEW.InclusionDecisionDate, NEW.ExclusionDecisionDate, NEW.InclusionDecisionType, NEW.ExclusionDecisionType, NEW.NodeId, NEW.AttributeType, NEW.OriginalSectionName, NEW.SubmissionProtectType, NEW.ExclusionProtectType, NEW.FileType, NEW.Status, NEW.SequenceInShow, NEW.SequenceExShow, NEW.PagesCount, NEW.FileSize, NEW.Sha1Hash, NEW.Sha256Hash, NEW.DigitalSignature, NEW.Md5Hash, NEW.SignatureMd5Hash, NEW.OriginalFilePath, NEW.AttributeNm, NEW.AttributeMnf, NEW.DrugProductName, NEW.ActiveSubstanceName, NEW.AuxiliarySubstanceName, NEW.IndicationText, NEW.SequenceInGuid, NEW.SequenceExGuid, NEW.ReplacedNodeID
    );
END;
 "

    ''' <summary>
    ''' Only the update trigger writes ChangedColumns.
    ''' </summary>
    Public Const Sequences_Log_Init As String = "
 CREATE TABLE IF NOT EXISTS 'Sequences_Log' (
    'LogID' INTEGER PRIMARY KEY AUTOINCREMENT,
    'OperationType' TEXT NOT NULL, -- 'INSERT', 'UPDATE', 'DELETE'
    'LogTimestamp' TEXT NOT NULL DEFAULT (datetime('now', 'localtime')), -- Время записи лога
    'Original_SequenceNx' TEXT, -- Первичный ключ из Sequences

    -- Старые значения (NULL для INSERT)
    'Old_SequenceNum' INTEGER,
    'Old_SequenceCountryCode' TEXT, -- VARCHAR -> TEXT
    'Old_SequenceProtectTypeNx' INTEGER,
    'Old_SequenceDescr' TEXT, -- VARCHAR -> TEXT
    'Old_SeqNumResDate' TEXT, -- DATE -> TEXT
    'Old_SeqIsApproved' INTEGER, -- BOOLEAN -> INTEGER (0 или 1)
    'Old_SeqApplTypeNx' INTEGER,
    'Old_SeqApplDate' TEXT, -- DATE -> TEXT

    -- Новые значения (NULL для DELETE)
    'New_SequenceNum' INTEGER,
    'New_SequenceCountryCode' TEXT,
    'New_SequenceProtectTypeNx' INTEGER,
    'New_SequenceDescr' TEXT,
    'New_SeqNumResDate' TEXT,
    'New_SeqIsApproved' INTEGER,
    'New_SeqApplTypeNx' INTEGER,
    'New_SeqApplDate' TEXT,
    'ChangedColumns' TEXT
);
"
    ''' <summary>
    ''' Only New_ values are written; the Old_ columns stay NULL.
    ''' </summary>
    Public Const trg_Sequences_Insert_Log_Init As String = "
 CREATE TRIGGER IF NOT EXISTS trg_Sequences_Insert_Log
AFTER INSERT ON Sequences
FOR EACH ROW
BEGIN
    INSERT INTO Sequences_Log (
        OperationType, Original_SequenceNx,
        New_SequenceNum, New_SequenceCountryCode, New_SequenceProtectTypeNx,
        New_SequenceDescr, New_SeqNumResDate, New_SeqIsApproved,
        New_SeqApplTypeNx, New_SeqApplDate
    )
    VALUES (
        'INSERT', NEW.SequenceNx,
        NEW.SequenceNum, NEW.SequenceCountryCode, NEW.SequenceProtectTypeNx,
        NEW.SequenceDescr, NEW.SeqNumResDate, NEW.SeqIsApproved,
        NEW.SeqApplTypeNx, NEW.SeqApplDate
    );
END;
"

    ''' <summary>
    ''' Only Old_ values are written; the New_ columns stay NULL.
    ''' </summary>
    Public Const trg_Sequences_Delete_Log_Init As String = "
 CREATE TRIGGER IF NOT EXISTS trg_Sequences_Delete_Log
AFTER DELETE ON Sequences
FOR EACH ROW
BEGIN
    INSERT INTO Sequences_Log (
        OperationType, Original_SequenceNx,
        Old_SequenceNum, Old_SequenceCountryCode, Old_SequenceProtectTypeNx,
        Old_SequenceDescr, Old_SeqNumResDate, Old_SeqIsApproved,
        Old_SeqApplTypeNx, Old_SeqApplDate
    )
    VALUES (
        'DELETE', OLD.SequenceNx,
        OLD.SequenceNum, OLD.SequenceCountryCode, OLD.SequenceProtectTypeNx,
        OLD.SequenceDescr, OLD.SeqNumResDate, OLD.SeqIsApproved,
        OLD.SeqApplTypeNx, OLD.SeqApplDate
    );
END;
"

    ''' <summary>
    ''' There is no IF NOT EXISTS, so creating it twice fails. SequenceNx is not among the compared
    ''' columns, so changing only the key writes no log row.
    ''' </summary>
    Public Const trg_Sequences_Update_Log_Init As String = "
 CREATE TRIGGER trg_Sequences_Update_Log
AFTER UPDATE ON Sequences
FOR EACH ROW
WHEN -- Эта часть ОЧЕНЬ ВАЖНА
    OLD.SequenceNum IS NOT NEW.SequenceNum OR
    OLD.SequenceCountryCode IS NOT NEW.SequenceCountryCode OR
    OLD.SequenceProtectTypeNx IS NOT NEW.SequenceProtectTypeNx OR
    OLD.SequenceDescr IS NOT NEW.SequenceDescr OR
    OLD.SeqNumResDate IS NOT NEW.SeqNumResDate OR
    OLD.SeqIsApproved IS NOT NEW.SeqIsApproved OR
    OLD.SeqApplTypeNx IS NOT NEW.SeqApplTypeNx OR
    OLD.SeqApplDate IS NOT NEW.SeqApplDate
BEGIN
    INSERT INTO Sequences_Log (
        OperationType, Original_SequenceNx, ChangedColumns, -- Добавили ChangedColumns
        -- Старые значения
        Old_SequenceNum, Old_SequenceCountryCode, Old_SequenceProtectTypeNx,
        Old_SequenceDescr, Old_SeqNumResDate, Old_SeqIsApproved,
        Old_SeqApplTypeNx, Old_SeqApplDate,
        -- Новые значения
        New_SequenceNum, New_SequenceCountryCode, New_SequenceProtectTypeNx,
        New_SequenceDescr, New_SeqNumResDate, New_SeqIsApproved,
        New_SeqApplTypeNx, New_SeqApplDate
    )
    VALUES (
        'UPDATE', OLD.SequenceNx,
        -- Формируем строку ChangedColumns
        trim(
           CASE WHEN OLD.SequenceNum IS NOT NEW.SequenceNum THEN 'SequenceNum,' ELSE '' END ||
           CASE WHEN OLD.SequenceCountryCode IS NOT NEW.SequenceCountryCode THEN 'SequenceCountryCode,' ELSE '' END ||
           CASE WHEN OLD.SequenceProtectTypeNx IS NOT NEW.SequenceProtectTypeNx THEN 'SequenceProtectTypeNx,' ELSE '' END ||
           CASE WHEN OLD.SequenceDescr IS NOT NEW.SequenceDescr THEN 'SequenceDescr,' ELSE '' END ||
           CASE WHEN OLD.SeqNumResDate IS NOT NEW.SeqNumResDate THEN 'SeqNumResDate,' ELSE '' END ||
           CASE WHEN OLD.SeqIsApproved IS NOT NEW.SeqIsApproved THEN 'SeqIsApproved,' ELSE '' END ||
           CASE WHEN OLD.SeqApplTypeNx IS NOT NEW.SeqApplTypeNx THEN 'SeqApplTypeNx,' ELSE '' END ||
           CASE WHEN OLD.SeqApplDate IS NOT NEW.SeqApplDate THEN 'SeqApplDate,' ELSE '' END
        , ','), -- Конец trim()
        -- Старые значения...
        OLD.SequenceNum, OLD.SequenceCountryCode, OLD.SequenceProtectTypeNx,
        OLD.SequenceDescr, OLD.SeqNumResDate, OLD.SeqIsApproved,
        OLD.SeqApplTypeNx, OLD.SeqApplDate,
        -- Новые значения...
        NEW.SequenceNum, NEW.SequenceCountryCode, NEW.SequenceProtectTypeNx,
        NEW.SequenceDescr, NEW.SeqNumResDate, NEW.SeqIsApproved,
        NEW.SeqApplTypeNx, NEW.SeqApplDate
    );
END;
"
    ''' <summary>
    ''' Filled with String.Format, where {0} is the NodeId. Each inclusion row is paired with every
    ''' exclusion row of the same node, so several exclusions give several rows. With none,
    ''' SequenceNumEnd is NULL.
    ''' </summary>
    Public Const getNodeINEX As String = "
    SELECT 
    first.ID, 
    first.Nodeid,  
    first.SequenceNum AS SequenceNumStart, 
    second.SequenceNum AS SequenceNumEnd, 
    first.CountryCode2
FROM 
    (SELECT ID, Nodeid, MainCountryCode, SequenceNx, SequenceNum, CountryCode2, SeqNumTypeInt, isSeqIn 
     FROM v_AllFilesSequenceRecords 
     WHERE isSeqIn = 1) AS first
LEFT JOIN 
    (SELECT ID, Nodeid, MainCountryCode, SequenceNx, SequenceNum, CountryCode2, SeqNumTypeInt, isSeqIn 
     FROM v_AllFilesSequenceRecords 
     WHERE isSeqIn = 0) AS second
ON first.Nodeid = second.Nodeid
WHERE first.NodeId='{0}'
"

    ''' <summary>
    ''' For each attribute, separately, takes the first non-empty value found walking up from the
    ''' node itself at Lvl 0. Sorting empty values at 999999 puts them after every filled ancestor.
    ''' When all are empty it falls back to the node's own value, which may be '' or NULL. The
    ''' fields can therefore come from different ancestors. The canonical set from
    ''' vEffectiveDossierNodeAttributes replaces all fields at once. That is overruled when an
    ''' ancestor closer than the canonical source, and without a DossierNodeAttributes row, has any
    ''' non-empty attribute of its own; in that case the walked values win.
    ''' </summary>
    Public Const v_TopParentAttributesInit As String = "
WITH RECURSIVE Ancestors (
    OriginalNodeId,
    CurrentNodeId,
    MainNodeID,
    AttributeNm, AttributeMnf, DrugProductName, ActiveSubstanceName,
    AuxiliarySubstanceName, IndicationText, AttributeType, Attributes,
    Lvl
) AS (
    -- Anchor Member
    SELECT
        NodeId AS OriginalNodeId, NodeId AS CurrentNodeId, MainNodeID,
        AttributeNm, AttributeMnf, DrugProductName, ActiveSubstanceName,
        AuxiliarySubstanceName, IndicationText, AttributeType, Attributes,
        0 AS Lvl
    FROM TreeNodeData
    UNION ALL
    -- Recursive Member
    SELECT
        a.OriginalNodeId, t.NodeId AS CurrentNodeId, t.MainNodeID,
        t.AttributeNm, t.AttributeMnf, t.DrugProductName, t.ActiveSubstanceName,
        t.AuxiliarySubstanceName, t.IndicationText, t.AttributeType, t.Attributes,
        a.Lvl + 1
    FROM Ancestors a
    JOIN TreeNodeData t ON a.MainNodeID = t.NodeId
),
LegacyAttributes AS (
SELECT DISTINCT -- DISTINCT нужен, т.к. оконная функция вычисляет значение для каждой строки предка
    a.OriginalNodeId AS NodeId,
    -- Для AttributeNm: Найти первое непустое значение, сортируя по уровню Lvl
    FIRST_VALUE(a.AttributeNm) OVER (
        PARTITION BY a.OriginalNodeId
        ORDER BY CASE WHEN COALESCE(a.AttributeNm, '') <> '' THEN a.Lvl ELSE 999999 END ASC, a.Lvl ASC
        -- ROWS BETWEEN UNBOUNDED PRECEDING AND UNBOUNDED FOLLOWING -- Окно по умолчанию
    ) AS FirstAncestor_AttributeNm,

    -- Для AttributeMnf:
    FIRST_VALUE(a.AttributeMnf) OVER (
        PARTITION BY a.OriginalNodeId
        ORDER BY CASE WHEN COALESCE(a.AttributeMnf, '') <> '' THEN a.Lvl ELSE 999999 END ASC, a.Lvl ASC
    ) AS FirstAncestor_AttributeMnf,

    -- Для DrugProductName:
    FIRST_VALUE(a.DrugProductName) OVER (
        PARTITION BY a.OriginalNodeId
        ORDER BY CASE WHEN COALESCE(a.DrugProductName, '') <> '' THEN a.Lvl ELSE 999999 END ASC, a.Lvl ASC
    ) AS FirstAncestor_DrugProductName,

    -- Для ActiveSubstanceName:
    FIRST_VALUE(a.ActiveSubstanceName) OVER (
        PARTITION BY a.OriginalNodeId
        ORDER BY CASE WHEN COALESCE(a.ActiveSubstanceName, '') <> '' THEN a.Lvl ELSE 999999 END ASC, a.Lvl ASC
    ) AS FirstAncestor_ActiveSubstanceName,

    -- Для AuxiliarySubstanceName:
    FIRST_VALUE(a.AuxiliarySubstanceName) OVER (
        PARTITION BY a.OriginalNodeId
        ORDER BY CASE WHEN COALESCE(a.AuxiliarySubstanceName, '') <> '' THEN a.Lvl ELSE 999999 END ASC, a.Lvl ASC
    ) AS FirstAncestor_AuxiliarySubstanceName,

    -- Для IndicationText:
    FIRST_VALUE(a.IndicationText) OVER (
        PARTITION BY a.OriginalNodeId
        ORDER BY CASE WHEN COALESCE(a.IndicationText, '') <> '' THEN a.Lvl ELSE 999999 END ASC, a.Lvl ASC
    ) AS FirstAncestor_IndicationText,

    -- Для AttributeType:
    FIRST_VALUE(a.AttributeType) OVER (
        PARTITION BY a.OriginalNodeId
        ORDER BY CASE WHEN COALESCE(a.AttributeType, '') <> '' THEN a.Lvl ELSE 999999 END ASC, a.Lvl ASC
    ) AS FirstAncestor_AttributeType,

    -- Для Attributes:
    FIRST_VALUE(a.Attributes) OVER (
        PARTITION BY a.OriginalNodeId
        ORDER BY CASE WHEN COALESCE(a.Attributes, '') <> '' THEN a.Lvl ELSE 999999 END ASC, a.Lvl ASC
    ) AS FirstAncestor_Attributes
FROM Ancestors a
),
ResolvedAttributes AS (
    SELECT legacy.*,
           effective.SourceNodeId,
           effective.AttributeNm AS CanonicalAttributeNm,
           effective.AttributeMnf AS CanonicalAttributeMnf,
           effective.DrugProductName AS CanonicalDrugProductName,
           effective.ActiveSubstanceName AS CanonicalActiveSubstanceName,
           effective.AuxiliarySubstanceName AS CanonicalAuxiliarySubstanceName,
           effective.IndicationText AS CanonicalIndicationText,
           effective.AttributeType AS CanonicalAttributeType,
           effective.Attributes AS CanonicalAttributes,
           CASE
               WHEN effective.SourceNodeId IS NULL THEN 0
               WHEN EXISTS (
                   SELECT 1
                   FROM Ancestors closer
                   LEFT JOIN DossierNodeAttributes canonicalCloser ON canonicalCloser.NodeId=closer.CurrentNodeId
                   WHERE closer.OriginalNodeId=legacy.NodeId
                     AND closer.Lvl < effective.SourceDepth
                     AND canonicalCloser.NodeId IS NULL
                     AND (
                         COALESCE(closer.AttributeNm,'')<>'' OR COALESCE(closer.AttributeMnf,'')<>'' OR
                         COALESCE(closer.DrugProductName,'')<>'' OR COALESCE(closer.ActiveSubstanceName,'')<>'' OR
                         COALESCE(closer.AuxiliarySubstanceName,'')<>'' OR COALESCE(closer.IndicationText,'')<>'' OR
                         COALESCE(closer.AttributeType,'')<>'' OR COALESCE(closer.Attributes,'')<>''
                     )
               ) THEN 0
               ELSE 1
           END AS UseCanonical
    FROM LegacyAttributes legacy
    LEFT JOIN vEffectiveDossierNodeAttributes effective ON effective.NodeId=legacy.NodeId
)
SELECT resolved.NodeId,
       CASE WHEN resolved.UseCanonical=1 THEN resolved.CanonicalAttributeNm ELSE resolved.FirstAncestor_AttributeNm END AS FirstAncestor_AttributeNm,
       CASE WHEN resolved.UseCanonical=1 THEN resolved.CanonicalAttributeMnf ELSE resolved.FirstAncestor_AttributeMnf END AS FirstAncestor_AttributeMnf,
       CASE WHEN resolved.UseCanonical=1 THEN resolved.CanonicalDrugProductName ELSE resolved.FirstAncestor_DrugProductName END AS FirstAncestor_DrugProductName,
       CASE WHEN resolved.UseCanonical=1 THEN resolved.CanonicalActiveSubstanceName ELSE resolved.FirstAncestor_ActiveSubstanceName END AS FirstAncestor_ActiveSubstanceName,
       CASE WHEN resolved.UseCanonical=1 THEN resolved.CanonicalAuxiliarySubstanceName ELSE resolved.FirstAncestor_AuxiliarySubstanceName END AS FirstAncestor_AuxiliarySubstanceName,
       CASE WHEN resolved.UseCanonical=1 THEN resolved.CanonicalIndicationText ELSE resolved.FirstAncestor_IndicationText END AS FirstAncestor_IndicationText,
       CASE WHEN resolved.UseCanonical=1 THEN resolved.CanonicalAttributeType ELSE resolved.FirstAncestor_AttributeType END AS FirstAncestor_AttributeType,
       CASE WHEN resolved.UseCanonical=1 THEN resolved.CanonicalAttributes ELSE resolved.FirstAncestor_Attributes END AS FirstAncestor_Attributes
FROM ResolvedAttributes resolved
ORDER BY resolved.NodeId;
"

    ''' <summary>
    ''' Acts only on rows marked 'delete' whose SequenceExGuid points at a protect-type-4 sequence.
    ''' Both SET expressions read the row's values from before the update. A row stays 'delete' only
    ''' if an uncancelled delete operation exists in a type 1, 2, 3 or 5 sequence. Otherwise it
    ''' becomes 'replacedby' when some node replaces it, and 'new' when none does. SequenceExGuid
    ''' takes the sequence of the highest-numbered, then newest, such operation. Failing that, it
    ''' takes the inclusion sequence of the best replacing child, and failing both it becomes NULL.
    ''' Rows that stay 'delete' now point at a non-4 sequence, so a second run finds nothing to
    ''' change.
    ''' </summary>
    Public Const qRepairDeleteInProtect4 As String = "
UPDATE TreeNodeData
SET FileOperationType = CASE
        WHEN EXISTS (
            SELECT 1
            FROM DossierFileOperations operation
            LEFT JOIN Sequences operationSequence ON operationSequence.SequenceNx=operation.SequenceNx
            WHERE operation.OperationType='delete'
              AND operation.NodeId=TreeNodeData.NodeId
              AND operation.CancelledAt IS NULL
              AND COALESCE(operationSequence.SequenceProtectTypeNx,0) IN (1,2,3,5)
        ) THEN 'delete'
        WHEN EXISTS (
            SELECT 1 FROM TreeNodeData child WHERE child.ReplacedNodeID=TreeNodeData.NodeId
        ) THEN 'replacedby'
        ELSE 'new'
    END,
    SequenceExGuid = COALESCE(
        (
            SELECT operation.SequenceNx
            FROM DossierFileOperations operation
            INNER JOIN Sequences operationSequence ON operationSequence.SequenceNx=operation.SequenceNx
            WHERE operation.OperationType='delete'
              AND operation.NodeId=TreeNodeData.NodeId
              AND operation.CancelledAt IS NULL
              AND operationSequence.SequenceProtectTypeNx IN (1,2,3,5)
            ORDER BY operationSequence.SequenceNum DESC, operation.CreatedAt DESC
            LIMIT 1
        ),
        (
            SELECT child.SequenceInGuid
            FROM TreeNodeData child
            LEFT JOIN Sequences childSequence ON childSequence.SequenceNx=child.SequenceInGuid
            WHERE child.ReplacedNodeID=TreeNodeData.NodeId
            ORDER BY CASE WHEN COALESCE(childSequence.SequenceProtectTypeNx,0)=4 THEN 1 ELSE 0 END,
                     COALESCE(childSequence.SequenceNum,-1) DESC,
                     child.ID DESC
            LIMIT 1
        )
    )
WHERE EXISTS (
    SELECT 1
    FROM Sequences s
    WHERE s.SequenceNx = TreeNodeData.SequenceExGuid
    AND s.SequenceProtectTypeNx = 4
)
AND FileOperationType = 'delete';"

    ''' <summary>
    ''' Rewrites stored value 5 as 2; a second run changes nothing. Each changed row adds an UPDATE
    ''' row to Sequences_Log.
    ''' </summary>
    Public Const qRepairSeqApplTypeNx As String = "
UPDATE Sequences
SET SeqApplTypeNx = 2
WHERE SeqApplTypeNx = 5;"

    ''' <summary>
    ''' Applies the same rebuild as the attribute triggers to existing rows. The name is the first
    ''' non-empty of active, auxiliary, product or indication, followed by ', ' and the
    ''' manufacturer. Example: 'A' with manufacturer 'M' gives 'A, M' and type 'API'. A manufacturer
    ''' alone keeps an existing API, SOLVENT or PRODUCT type in upper case, and otherwise gets NULL.
    ''' Rows are written only when a value would change, so unchanged rows add nothing to the log.
    ''' Free-text Attributes without a type are skipped. Names are trimmed for the type test but not
    ''' for Attributes, so a name of spaces only still counts for Attributes.
    ''' </summary>
    Public Const qRepairTreeNodeDataStructuredAttributes As String = "
UPDATE TreeNodeData
SET
    Attributes = (
        CASE
            WHEN COALESCE(NULLIF(ActiveSubstanceName, ''), NULLIF(AuxiliarySubstanceName, ''), NULLIF(DrugProductName, ''), NULLIF(IndicationText, '')) IS NOT NULL
             AND NULLIF(AttributeMnf, '') IS NOT NULL
            THEN COALESCE(NULLIF(ActiveSubstanceName, ''), NULLIF(AuxiliarySubstanceName, ''), NULLIF(DrugProductName, ''), NULLIF(IndicationText, '')) || ', ' || AttributeMnf

            WHEN COALESCE(NULLIF(ActiveSubstanceName, ''), NULLIF(AuxiliarySubstanceName, ''), NULLIF(DrugProductName, ''), NULLIF(IndicationText, '')) IS NOT NULL
            THEN COALESCE(NULLIF(ActiveSubstanceName, ''), NULLIF(AuxiliarySubstanceName, ''), NULLIF(DrugProductName, ''), NULLIF(IndicationText, ''))

            WHEN NULLIF(AttributeMnf, '') IS NOT NULL
            THEN AttributeMnf

            ELSE ''
        END
    ),
    AttributeType = (
        CASE
            WHEN NULLIF(TRIM(ActiveSubstanceName), '') IS NOT NULL THEN 'API'
            WHEN NULLIF(TRIM(AuxiliarySubstanceName), '') IS NOT NULL THEN 'SOLVENT'
            WHEN NULLIF(TRIM(DrugProductName), '') IS NOT NULL THEN 'PRODUCT'
            WHEN NULLIF(TRIM(IndicationText), '') IS NOT NULL THEN 'INDICATION'
            WHEN NULLIF(TRIM(AttributeMnf), '') IS NOT NULL AND UPPER(TRIM(AttributeType)) IN ('API','SOLVENT','PRODUCT') THEN UPPER(TRIM(AttributeType))
            ELSE NULL
        END
    )
WHERE NOT (COALESCE(AttributeType, '') = '' AND COALESCE(Attributes, '') <> '')
AND (
    COALESCE(ActiveSubstanceName, '') <> ''
    OR COALESCE(AuxiliarySubstanceName, '') <> ''
    OR COALESCE(DrugProductName, '') <> ''
    OR COALESCE(IndicationText, '') <> ''
    OR COALESCE(AttributeMnf, '') <> ''
)
AND (
    COALESCE(Attributes, '') <> COALESCE(
        CASE
            WHEN COALESCE(NULLIF(ActiveSubstanceName, ''), NULLIF(AuxiliarySubstanceName, ''), NULLIF(DrugProductName, ''), NULLIF(IndicationText, '')) IS NOT NULL
             AND NULLIF(AttributeMnf, '') IS NOT NULL
            THEN COALESCE(NULLIF(ActiveSubstanceName, ''), NULLIF(AuxiliarySubstanceName, ''), NULLIF(DrugProductName, ''), NULLIF(IndicationText, '')) || ', ' || AttributeMnf

            WHEN COALESCE(NULLIF(ActiveSubstanceName, ''), NULLIF(AuxiliarySubstanceName, ''), NULLIF(DrugProductName, ''), NULLIF(IndicationText, '')) IS NOT NULL
            THEN COALESCE(NULLIF(ActiveSubstanceName, ''), NULLIF(AuxiliarySubstanceName, ''), NULLIF(DrugProductName, ''), NULLIF(IndicationText, ''))

            WHEN NULLIF(AttributeMnf, '') IS NOT NULL
            THEN AttributeMnf

            ELSE ''
        END,
        ''
    )
    OR COALESCE(AttributeType, '') <> COALESCE(
        CASE
            WHEN NULLIF(TRIM(ActiveSubstanceName), '') IS NOT NULL THEN 'API'
            WHEN NULLIF(TRIM(AuxiliarySubstanceName), '') IS NOT NULL THEN 'SOLVENT'
            WHEN NULLIF(TRIM(DrugProductName), '') IS NOT NULL THEN 'PRODUCT'
            WHEN NULLIF(TRIM(IndicationText), '') IS NOT NULL THEN 'INDICATION'
            WHEN NULLIF(TRIM(AttributeMnf), '') IS NOT NULL AND UPPER(TRIM(AttributeType)) IN ('API','SOLVENT','PRODUCT') THEN UPPER(TRIM(AttributeType))
            ELSE NULL
        END,
        ''
    )
);"

    ''' <summary>
    ''' AddedDate uses local time. The index is not unique, so duplicates are held off only by the
    ''' NOT EXISTS check.
    ''' </summary>
    Public Const qAllFilesSequenceRecordsHistory_InitFill As String = "
-- Step 1: Create the history table if it doesn't already exist.
-- We use appropriate data types based on the view definition.
-- TEXT is generally safe for codes and IDs that might be GUIDs.
-- INTEGER for SequenceNum.
-- TEXT for the timestamp in a standard format.
CREATE TABLE IF NOT EXISTS AllFilesSequenceRecordsHistory (
    NodeId TEXT,                     -- Assuming NodeId might be a GUID or similar text ID
    MainCountryCode TEXT,
    SequenceNx TEXT,                 -- Assuming SequenceNx might be a GUID or similar text ID
    SequenceNum INTEGER,
    CountryCode2 TEXT,
    isSeqIn INTEGER,                 -- Added: Represents TRUE (1) or FALSE (0)
    AddedDate TEXT NOT NULL          -- Store insertion timestamp as ISO8601 text
);

-- Optional: Create an index to speed up the duplicate check,
-- especially if the history table becomes large.
-- The index should cover all columns used for the uniqueness check.
DROP INDEX IF EXISTS idx_AllFilesSequenceRecordsHistory_UniqueCheck; -- Drop old index if it exists without isSeqIn
CREATE INDEX IF NOT EXISTS idx_AllFilesSequenceRecordsHistory_UniqueCheck
ON AllFilesSequenceRecordsHistory (NodeId, MainCountryCode, SequenceNx, SequenceNum, CountryCode2, isSeqIn); -- Added isSeqIn


-- Step 2: Insert records from the view into the history table,
-- ensuring no duplicates are added based on the combination of
-- NodeId, MainCountryCode, SequenceNx, SequenceNum, and CountryCode2.
INSERT INTO AllFilesSequenceRecordsHistory (
    NodeId,
    MainCountryCode,
    SequenceNx,
    SequenceNum,
    CountryCode2,
    isSeqIn,                      -- Added
    AddedDate
)
SELECT
    v.NodeId,
    v.MainCountryCode,
    v.SequenceNx,
    v.SequenceNum,
    v.CountryCode2,
    v.isSeqIn,                    -- Added: Select the value from the view
    datetime('now', 'localtime') -- Get current timestamp in 'YYYY-MM-DD HH:MM:SS' format (local time)
FROM
    v_AllFilesSequenceRecords v -- Alias the source view
WHERE
    -- Check if a row with the exact same values (including NULLs)
    -- does NOT already exist in the history table.
    -- The  Is  operator handles NULL comparisons correctly (NULL IS NULL evaluates to TRUE).
    NOT EXISTS (
        SELECT 1 -- Select anything, we just need to know if a row exists
        FROM AllFilesSequenceRecordsHistory h -- Alias the history table
        WHERE
            h.NodeId          IS v.NodeId
            AND h.MainCountryCode IS v.MainCountryCode
            AND h.SequenceNx      IS v.SequenceNx
            AND h.SequenceNum     IS v.SequenceNum
            AND h.CountryCode2    IS v.CountryCode2
            AND h.isSeqIn         IS v.isSeqIn -- Added: Check isSeqIn as well
    );

-- Note: If you run this multiple times, it will only add rows
-- from the current state of `v_AllFilesSequenceRecords` that
-- are not already present in `AllFilesSequenceRecordsHistory`
-- with the exact same combination of values in the checked columns.
"

    ''' <summary>
    ''' Rebuilds Attributes and AttributeType from the structured fields right after an insert,
    ''' addressing the row by rowid. It also fires when only AttributeType is set; with no
    ''' structured fields that leaves Attributes '' and AttributeType NULL. Free-text Attributes
    ''' with an empty type is kept as inserted. The inner UPDATE can also add an UPDATE row to
    ''' TreeNodeData_Log. There is no IF NOT EXISTS, so creating it twice fails.
    ''' </summary>
    Public Const trg_TreeNodeData_Attr_Insert_init As String = "
-- Триггер для INSERT
CREATE TRIGGER trg_TreeNodeData_Attr_Insert
AFTER INSERT ON TreeNodeData
WHEN NOT (COALESCE(NEW.AttributeType, '') = '' AND COALESCE(NEW.Attributes, '') <> '')
AND (
    COALESCE(NEW.ActiveSubstanceName, '') <> ''
    OR COALESCE(NEW.AuxiliarySubstanceName, '') <> ''
    OR COALESCE(NEW.DrugProductName, '') <> ''
    OR COALESCE(NEW.IndicationText, '') <> ''
    OR COALESCE(NEW.AttributeMnf, '') <> ''
    OR COALESCE(NEW.AttributeType, '') <> ''
    OR COALESCE(NEW.Attributes, '') <> ''
)
BEGIN
    UPDATE TreeNodeData
    SET 
          Attributes =  (
            CASE
                -- Случай 1: Обе части существуют (не NULL и не пустые строки)
                WHEN COALESCE(NULLIF(NEW.ActiveSubstanceName, ''), NULLIF(NEW.AuxiliarySubstanceName, ''), NULLIF(NEW.DrugProductName, ''), NULLIF(NEW.IndicationText, '')) IS NOT NULL
                 AND NULLIF(NEW.AttributeMnf, '') IS NOT NULL
                THEN COALESCE(NULLIF(NEW.ActiveSubstanceName, ''), NULLIF(NEW.AuxiliarySubstanceName, ''), NULLIF(NEW.DrugProductName, ''), NULLIF(NEW.IndicationText, '')) || ', ' || NEW.AttributeMnf

                -- Случай 2: Существует только первая часть
                WHEN COALESCE(NULLIF(NEW.ActiveSubstanceName, ''), NULLIF(NEW.AuxiliarySubstanceName, ''), NULLIF(NEW.DrugProductName, ''), NULLIF(NEW.IndicationText, '')) IS NOT NULL
                THEN COALESCE(NULLIF(NEW.ActiveSubstanceName, ''), NULLIF(NEW.AuxiliarySubstanceName, ''), NULLIF(NEW.DrugProductName, ''), NULLIF(NEW.IndicationText, ''))

                -- Случай 3: Существует только вторая часть
                WHEN NULLIF(NEW.AttributeMnf, '') IS NOT NULL
                THEN NEW.AttributeMnf

                -- Случай 4: Обе части пустые
                ELSE ''
            END
        ),
        
        
         AttributeType = (
            CASE
                WHEN NULLIF(TRIM(NEW.ActiveSubstanceName), '') IS NOT NULL THEN 'API'
                WHEN NULLIF(TRIM(NEW.AuxiliarySubstanceName), '') IS NOT NULL THEN 'SOLVENT'
                WHEN NULLIF(TRIM(NEW.DrugProductName), '') IS NOT NULL THEN 'PRODUCT'
                WHEN NULLIF(TRIM(NEW.IndicationText), '') IS NOT NULL THEN 'INDICATION'
                WHEN NULLIF(TRIM(NEW.AttributeMnf), '') IS NOT NULL AND UPPER(TRIM(NEW.AttributeType)) IN ('API','SOLVENT','PRODUCT') THEN UPPER(TRIM(NEW.AttributeType))
                ELSE NULL -- Если ни одно из полей не заполнено, ставим NULL
            END
        )
    WHERE rowid = NEW.rowid;
END;

"

    ''' <summary>
    ''' Fires only when one of the five listed structured columns is assigned. Writing Attributes or
    ''' AttributeType directly does not fire it, so its own inner UPDATE cannot trigger it again.
    ''' Rows whose old state had free-text Attributes and no AttributeType are left alone. The
    ''' rebuild rules are the same as in trg_TreeNodeData_Attr_Insert, and the statement has no IF
    ''' NOT EXISTS.
    ''' </summary>
    Public Const trg_TreeNodeData_Attr_Update_init As String = "
-- Триггер для UPDATE
CREATE TRIGGER trg_TreeNodeData_Attr_Update
AFTER UPDATE OF ActiveSubstanceName, AttributeMnf, AuxiliarySubstanceName, DrugProductName, IndicationText ON TreeNodeData
WHEN NOT (COALESCE(OLD.AttributeType, '') = '' AND COALESCE(OLD.Attributes, '') <> '')
AND (
    COALESCE(NEW.ActiveSubstanceName, '') <> ''
    OR COALESCE(NEW.AuxiliarySubstanceName, '') <> ''
    OR COALESCE(NEW.DrugProductName, '') <> ''
    OR COALESCE(NEW.IndicationText, '') <> ''
    OR COALESCE(NEW.AttributeMnf, '') <> ''
    OR COALESCE(NEW.AttributeType, '') <> ''
    OR COALESCE(NEW.Attributes, '') <> ''
    OR COALESCE(OLD.ActiveSubstanceName, '') <> ''
    OR COALESCE(OLD.AuxiliarySubstanceName, '') <> ''
    OR COALESCE(OLD.DrugProductName, '') <> ''
    OR COALESCE(OLD.IndicationText, '') <> ''
    OR COALESCE(OLD.AttributeMnf, '') <> ''
    OR COALESCE(OLD.AttributeType, '') <> ''
    OR COALESCE(OLD.Attributes, '') <> ''
)
BEGIN
    UPDATE TreeNodeData
    SET 
            Attributes =  (
            CASE
                -- Случай 1: Обе части существуют (не NULL и не пустые строки)
                WHEN COALESCE(NULLIF(NEW.ActiveSubstanceName, ''), NULLIF(NEW.AuxiliarySubstanceName, ''), NULLIF(NEW.DrugProductName, ''), NULLIF(NEW.IndicationText, '')) IS NOT NULL
                 AND NULLIF(NEW.AttributeMnf, '') IS NOT NULL
                THEN COALESCE(NULLIF(NEW.ActiveSubstanceName, ''), NULLIF(NEW.AuxiliarySubstanceName, ''), NULLIF(NEW.DrugProductName, ''), NULLIF(NEW.IndicationText, '')) || ', ' || NEW.AttributeMnf

                -- Случай 2: Существует только первая часть
                WHEN COALESCE(NULLIF(NEW.ActiveSubstanceName, ''), NULLIF(NEW.AuxiliarySubstanceName, ''), NULLIF(NEW.DrugProductName, ''), NULLIF(NEW.IndicationText, '')) IS NOT NULL
                THEN COALESCE(NULLIF(NEW.ActiveSubstanceName, ''), NULLIF(NEW.AuxiliarySubstanceName, ''), NULLIF(NEW.DrugProductName, ''), NULLIF(NEW.IndicationText, ''))

                -- Случай 3: Существует только вторая часть
                WHEN NULLIF(NEW.AttributeMnf, '') IS NOT NULL
                THEN NEW.AttributeMnf

                -- Случай 4: Обе части пустые
                ELSE ''
            END
        ),
        
        
         AttributeType = (
            CASE
                WHEN NULLIF(TRIM(NEW.ActiveSubstanceName), '') IS NOT NULL THEN 'API'
                WHEN NULLIF(TRIM(NEW.AuxiliarySubstanceName), '') IS NOT NULL THEN 'SOLVENT'
                WHEN NULLIF(TRIM(NEW.DrugProductName), '') IS NOT NULL THEN 'PRODUCT'
                WHEN NULLIF(TRIM(NEW.IndicationText), '') IS NOT NULL THEN 'INDICATION'
                WHEN NULLIF(TRIM(NEW.AttributeMnf), '') IS NOT NULL AND UPPER(TRIM(NEW.AttributeType)) IN ('API','SOLVENT','PRODUCT') THEN UPPER(TRIM(NEW.AttributeType))
                ELSE NULL -- Если ни одно из полей не заполнено, ставим NULL
            END
        )
    WHERE rowid = NEW.rowid;
END;"

    ''' <summary>
    ''' Declared ReadOnly because the image index token is expanded at run time. Guids become NULL
    ''' and the other fields ''. vw_UpdateSequenceGuids and v_AllFilesSequenceRecords skip these
    ''' rows, so they are not linked again.
    ''' </summary>
    Public ReadOnly qClearEmbeddedWordSourceSequenceData As String = DossierFileLifecycleSql.ExpandKnownImageIndexTokens("
UPDATE TreeNodeData
SET SequenceInGuid = NULL,
    SequenceExGuid = NULL,
    MohSubmitDate = '',
    MohSubmitNumber = '',
    LinkedFileHash = '',
    FileOperationType = '',
    DeleteSubmitDate = '',
    DeleteSubmitNumber = '',
    InclusionDecisionDate = '',
    ExclusionDecisionDate = '',
    InclusionDecisionType = '',
    ExclusionDecisionType = '',
    SubmissionProtectType = '',
    ExclusionProtectType = '',
    FileType = '',
    Status = '',
    SequenceInShow = '',
    SequenceExShow = ''
WHERE ImageIndex = $EmbeddedWordSourceImageIndex$;
")

    ''' <summary>
    ''' A node matches a sequence when the SequenceNum equals MohSubmitNumber (isSeqInsert) or
    ''' DeleteSubmitNumber (isSeqExclude). The country must also match: either MainCountryCode, with
    ''' empty read as 'RC', or a FileName containing the code before '.zip'. For example, code 'XY'
    ''' matches 'pkg_XY_0003.zip'. LIKE ignores ASCII case, and an empty sequence country matches
    ''' every .zip name. Several matching sequences give several rows per ID, and unmatched nodes
    ''' still appear with both flags 0.
    ''' </summary>
    Public ReadOnly vw_UpdateSequenceGuidsInit As String = DossierFileLifecycleSql.ExpandKnownImageIndexTokens("SELECT
        t.ID, 
        t.SequenceInGuid, 
        t.SequenceExGuid, 
        s.SequenceNx, 
       CASE 
            WHEN s.SequenceNum = t.MohSubmitNumber 
            AND (s.SequenceCountryCode = COALESCE(NULLIF(t.MainCountryCode,''),'RC') OR t.FileName like '%'||s.SequenceCountryCode||'%.zip')
            THEN 1 
            ELSE 0 
        END as isSeqInsert, 
        CASE 
            WHEN s.SequenceNum = t.DeleteSubmitNumber 
            AND (s.SequenceCountryCode = COALESCE(NULLIF(t.MainCountryCode,''),'RC') OR t.FileName like '%'||s.SequenceCountryCode||'%.zip') 
            THEN 1 
            ELSE 0 
        END as isSeqExclude 
FROM TreeNodeData t 
LEFT OUTER JOIN Sequences s 
        ON (s.SequenceNum = t.MohSubmitNumber OR s.SequenceNum = t.DeleteSubmitNumber) 
        AND (s.SequenceCountryCode = COALESCE(NULLIF(t.MainCountryCode,''),'RC') OR t.FileName like '%'||s.SequenceCountryCode||'%.zip')
    WHERE t.ImageIndex <> $EmbeddedWordSourceImageIndex$")

    ''' <summary>
    ''' The lifecycle expressions are expanded once, when the module is initialised.
    ''' </summary>
    Public ReadOnly vTreeNodeDataInit As String = DossierFileLifecycleSql.ExpandLifecycleExpressions(vTreeNodeDataTemplate)

    ''' <summary>
    ''' Gives one row per file and sequence record, combined with UNION, which drops duplicate
    ''' tuples. Each file gets an inclusion row from SequenceInGuid, even when that is NULL. Legacy
    ''' exclusion rows come from SequenceExGuid or FileOperationType unless a live operation already
    ''' covers them. Uncancelled delete and replace operations add rows; for replace, NodeId is the
    ''' target. A replacedby file whose exclusion sequence is type 4 gets a NULL row when its
    ''' replacement has no sequence type. Files whose own inclusion sequence is type 4 get no
    ''' exclusion rows. CountryCode2 takes the sequence country, then the operation country, then
    ''' MainCountryCode or 'RC'. TRUE and FALSE are stored as 1 and 0.
    ''' </summary>
    Public ReadOnly v_AllFilesSequenceRecordsInit As String = DossierFileLifecycleSql.ExpandKnownImageIndexTokens("
    SELECT t.ID,t.NodeId,
    t.MainCountryCode,
    sq.SequenceNx,
    COALESCE(s.SequenceNum, CASE WHEN sq.SequenceNx IS NULL THEN -1 ELSE 0 END) as SequenceNum,
    COALESCE(NULLIF(s.SequenceCountryCode,''), NULLIF(sq.OperationCountryCode,''), CASE WHEN sq.SequenceNx IS NULL THEN COALESCE(NULLIF(t.MainCountryCode,''),'RC') ELSE 'RC' END) as CountryCode2,
    COALESCE(s.SequenceProtectTypeNx, CASE WHEN sq.SequenceNx IS NULL THEN -1 ELSE 0 END) as SeqNumTypeInt,
	sq.isSeqIn,
    sq.OperationType,
    sq.OperationId
FROM TreeNodeData t
LEFT JOIN (
    SELECT DISTINCT SequenceInGuid as SequenceNx, NodeId, TRUE as isSeqIn,
           'include' as OperationType, NULL as OperationId, NULL as OperationCountryCode
    FROM TreeNodeData 
    UNION
    -- Legacy/fallback exclusion row. Canonical operation rows are excluded here
    -- to avoid duplicates.
    SELECT DISTINCT t.SequenceExGuid as SequenceNx, t.NodeId, FALSE as isSeqIn,
           CASE WHEN LOWER(TRIM(COALESCE(t.FileOperationType,'')))='delete' THEN 'delete' ELSE 'replace' END as OperationType,
           NULL as OperationId, NULL as OperationCountryCode
    FROM TreeNodeData t
	LEFT OUTER JOIN v_ReplacementFirstNotRejectedNodeIds vFirstNextNode ON vFirstNextNode.OriginalNodeId = t.NodeId
	LEFT OUTER JOIN Sequences sIN ON t.SequenceInGuid = sIN.SequenceNx
    WHERE COALESCE(sIN.SequenceProtectTypeNx,-1)<>4
      AND (t.SequenceExGuid IS NOT NULL AND t.SequenceExGuid <> ''
           OR (t.SequenceExGuid IS NULL AND (t.FileOperationType='delete'
               OR (t.FileOperationType='replacedby' AND vFirstNextNode.FirstNotRejectedNodeId IS NOT NULL))))
      AND NOT (
          LOWER(TRIM(COALESCE(t.FileOperationType,'')))='delete'
          AND EXISTS (
              SELECT 1
              FROM DossierFileOperations operation
              WHERE operation.OperationType='delete'
                AND operation.NodeId=t.NodeId
                AND operation.CancelledAt IS NULL
                AND operation.SequenceNx IS t.SequenceExGuid
          )
      )
      AND NOT (
          LOWER(TRIM(COALESCE(t.FileOperationType,'')))='replacedby'
          AND EXISTS (
              SELECT 1
              FROM DossierFileOperations operation
              WHERE operation.OperationType='replace'
                AND operation.TargetNodeId=t.NodeId
                AND operation.CancelledAt IS NULL
          )
      )
    UNION
    -- Canonical explicit delete events, including repeated and rejected attempts.
    SELECT operation.SequenceNx, operation.NodeId, FALSE as isSeqIn,
           'delete' as OperationType, operation.OperationId, operation.CountryCode as OperationCountryCode
    FROM DossierFileOperations operation
    INNER JOIN TreeNodeData operationNode ON operationNode.NodeId=operation.NodeId
    LEFT OUTER JOIN Sequences operationInSequence ON operationInSequence.SequenceNx=operationNode.SequenceInGuid
    WHERE operation.OperationType='delete'
      AND operation.CancelledAt IS NULL
      AND COALESCE(operationInSequence.SequenceProtectTypeNx,-1)<>4
    UNION
    -- Canonical replace events. NodeId in this row is the replaced target;
    -- the replacing version is stored in operation.NodeId.
    SELECT operation.SequenceNx, operation.TargetNodeId, FALSE as isSeqIn,
           'replace' as OperationType, operation.OperationId, operation.CountryCode as OperationCountryCode
    FROM DossierFileOperations operation
    INNER JOIN TreeNodeData replacingNode ON replacingNode.NodeId=operation.NodeId
    INNER JOIN TreeNodeData targetNode ON targetNode.NodeId=operation.TargetNodeId
    LEFT OUTER JOIN Sequences targetInSequence ON targetInSequence.SequenceNx=targetNode.SequenceInGuid
    WHERE operation.OperationType='replace'
      AND operation.CancelledAt IS NULL
      AND COALESCE(targetInSequence.SequenceProtectTypeNx,-1)<>4
    UNION --Добавляем новые файлы и опреации для исключаемых файлов, которые ранее были попытки исключить в исключающей проследовательности
    SELECT DISTINCT NULL as SequenceNx, t.NodeId, FALSE as isSeqIn,
           'replace' as OperationType, NULL as OperationId, NULL as OperationCountryCode
    FROM TreeNodeData t
	LEFT OUTER JOIN v_ReplacementFirstNotRejectedNodeIds vFirstNextNode ON vFirstNextNode.OriginalNodeId = t.NodeId
	LEFT OUTER JOIN Sequences sIN ON t.SequenceInGuid = sIN.SequenceNx
	LEFT OUTER JOIN Sequences sEX ON t.SequenceExGuid = sEX.SequenceNx
    LEFT OUTER JOIN  TreeNodeData tNext ON tNext.NodeId = vFirstNextNode.FirstNotRejectedNodeId
	LEFT OUTER JOIN Sequences sNextIN ON tNext.SequenceInGuid = sNextIN.SequenceNx
    WHERE COALESCE(sIN.SequenceProtectTypeNx,-1)<>4
      AND t.SequenceExGuid IS NOT NULL
      AND sEX.SequenceProtectTypeNx=4
      AND t.FileOperationType='replacedby'
      AND COALESCE(vFirstNextNode.FirstNotRejectedNodeId,'')<>''
      AND sNextIN.SequenceProtectTypeNx IS NULL
      AND NOT EXISTS (
          SELECT 1
          FROM DossierFileOperations operation
          WHERE operation.OperationType='replace'
            AND operation.TargetNodeId=t.NodeId
            AND operation.CancelledAt IS NULL
      )
) sq ON sq.NodeId = t.NodeId
LEFT OUTER JOIN Sequences s ON s.SequenceNx = sq.SequenceNx
	 WHERE COALESCE(t.FilePath,'')<>'' AND COALESCE(t.MainDrugRegistrationDocCode,'')<>'' AND t.ImageIndex <> $EmbeddedWordSourceImageIndex$ ")

    ''' <summary>
    ''' Table of contents built with String.Format: {0} is the snapshot table name and {1} is the
    ''' code that stands for 'RC' when matching countries. A snapshot row is matched to the tree by
    ''' DossierFileId, else MD5LikeHash, plus the country; the lowest NodeId is taken when several
    ''' match. Unmatched rows are still listed, under a '[doc code]' name. A 'replace' row appears
    ''' twice: once as incoming, and once as outgoing with DocId and ModDocId swapped so that it
    ''' describes the replaced file. Outgoing SequenceIn keeps the first four characters of
    ''' SequenceInShow, so '0007 - II' becomes '0007'. Numbers are padded with '%04d' so that text
    ''' sorting matches numeric order, e.g. '0009' before '0010'. Checksums are taken from the
    ''' snapshot first, otherwise SHA-256, then SHA-1, then MD5.
    ''' </summary>
    Public ReadOnly TOCquery As String = DossierFileLifecycleSql.ExpandKnownImageIndexTokens("
WITH IncomingRows AS (
    SELECT
        imp.Id AS SourceXmlRowId,
        0 AS IsOutgoingOperation,
        COALESCE(tMain.OtdNumber,'') AS SectionNumber,
        COALESCE(NULLIF(TRIM(COALESCE(tMain.FileName,'')),''), '[' || COALESCE(imp.DrugRegistrationDocCode,'') || ']') AS SectionName,
        COALESCE(NULLIF(imp.DocName,''), vt.FileName, '') AS DocName,
        COALESCE(NULLIF(imp.DrugRegistrationDocCode,''), vt.MainDrugRegistrationDocCode, '') AS DocCode,
        CASE WHEN imp.attrAPI IS NOT NULL AND imp.attrAPI != '' THEN 'API: ' || imp.attrAPI || CHAR(10) ELSE '' END ||
        CASE WHEN imp.attrSOLVENT IS NOT NULL AND imp.attrSOLVENT != '' THEN 'SOLVENT: ' || imp.attrSOLVENT || CHAR(10) ELSE '' END ||
        CASE WHEN imp.ActiveSubstanceName IS NOT NULL AND imp.ActiveSubstanceName != '' THEN 'ActiveSubstanceName: ' || imp.ActiveSubstanceName || CHAR(10) ELSE '' END ||
        CASE WHEN imp.ManufacturerName IS NOT NULL AND imp.ManufacturerName != '' THEN 'ManufacturerName: ' || imp.ManufacturerName || CHAR(10) ELSE '' END ||
        CASE WHEN imp.AuxiliarySubstanceName IS NOT NULL AND imp.AuxiliarySubstanceName != '' THEN 'AuxiliarySubstanceName: ' || imp.AuxiliarySubstanceName || CHAR(10) ELSE '' END ||
        CASE WHEN imp.DrugProductName IS NOT NULL AND imp.DrugProductName != '' THEN 'DrugProductName: ' || imp.DrugProductName || CHAR(10) ELSE '' END ||
        CASE WHEN imp.IndicationText IS NOT NULL AND imp.IndicationText != '' THEN 'IndicationText: ' || imp.IndicationText ELSE '' END ||
        CASE WHEN COALESCE(imp.attrAPI,'') || COALESCE(imp.attrSOLVENT,'') || COALESCE(imp.ActiveSubstanceName,'') ||
                       COALESCE(imp.ManufacturerName,'') || COALESCE(imp.AuxiliarySubstanceName,'') ||
                       COALESCE(imp.DrugProductName,'') || COALESCE(imp.IndicationText,'') = ''
             THEN COALESCE(vt.Attributes,'') ELSE '' END AS CombinedAttrInfo,
        COALESCE(imp.OperationAttribute,'') AS OperationAttribute,
        COALESCE(imp.OperationAttribute,'') AS FileOperationType,
        printf('%04d', imp.SnapshotSequenceNumber) AS SequenceIn,
        '' AS SequenceEx,
        COALESCE(imp.DocId,'') AS DocId,
        COALESCE(NULLIF(imp.ModDocId,''), (
            SELECT COALESCE(NULLIF(replaced.DossierFileId,''),replaced.MD5LikeHash)
            FROM vTreeNodeData replaced WHERE replaced.NodeId=vt.ReplacedNodeID LIMIT 1), '') AS ModDocId,
        COALESCE(imp.SnapshotCountryCode, imp.UnifiedCountryCode, '') AS CountryCode,
        printf('%04d', imp.SnapshotSequenceNumber) AS SequenceNumber,
        COALESCE(NULLIF(imp.DocCreationDate,''),vt.DossierAddDate,'') AS DocCreationDate,
        COALESCE(NULLIF(imp.MediaTypeCode,''),
            CASE
                WHEN LOWER(vt.FilePath) LIKE '%.pdf' THEN 'application/pdf'
                WHEN LOWER(vt.FilePath) LIKE '%.docx' THEN 'application/vnd.openxmlformats-officedocument.wordprocessingml.document'
                WHEN LOWER(vt.FilePath) LIKE '%.doc' THEN 'application/msword'
                WHEN LOWER(vt.FilePath) LIKE '%.xlsx' THEN 'application/vnd.openxmlformats-officedocument.spreadsheetml.sheet'
                WHEN LOWER(vt.FilePath) LIKE '%.xls' THEN 'application/vnd.ms-excel'
                WHEN LOWER(vt.FilePath) LIKE '%.xml' THEN 'application/xml'
                WHEN LOWER(vt.FilePath) LIKE '%.html' OR LOWER(vt.FilePath) LIKE '%.htm' THEN 'text/html'
                WHEN LOWER(vt.FilePath) LIKE '%.txt' THEN 'text/plain'
                WHEN LOWER(vt.FilePath) LIKE '%.jpg' OR LOWER(vt.FilePath) LIKE '%.jpeg' THEN 'image/jpeg'
                WHEN LOWER(vt.FilePath) LIKE '%.png' THEN 'image/png'
                WHEN LOWER(vt.FilePath) LIKE '%.tif' OR LOWER(vt.FilePath) LIKE '%.tiff' THEN 'image/tiff'
                ELSE ''
            END,'') AS MediaType,
        COALESCE(vt.FileSize,'') AS FileSize,
        COALESCE(vt.PagesCount,'') AS PagesCount,
        COALESCE(NULLIF(imp.CheckAlgorithm,''), CASE
            WHEN COALESCE(vt.Sha256Hash,'')<>'' THEN 'SHA-256'
            WHEN COALESCE(vt.Sha1Hash,'')<>'' THEN 'SHA-1'
            WHEN COALESCE(vt.Md5Hash,'')<>'' THEN 'MD5'
            ELSE '' END) AS HashAlgorithm,
        CASE
            WHEN COALESCE(imp.CheckSum,'')<>'' AND COALESCE(imp.CheckAlgorithm,'')<>'' THEN imp.CheckAlgorithm || ': ' || imp.CheckSum
            WHEN COALESCE(imp.CheckSum,'')<>'' THEN imp.CheckSum
            WHEN COALESCE(vt.Sha256Hash,'')<>'' THEN 'SHA-256: ' || vt.Sha256Hash
            WHEN COALESCE(vt.Sha1Hash,'')<>'' THEN 'SHA-1: ' || vt.Sha1Hash
            WHEN COALESCE(vt.Md5Hash,'')<>'' THEN 'MD5: ' || vt.Md5Hash
            ELSE '' END AS CheckSum,
        COALESCE(NULLIF(CASE WHEN UPPER(REPLACE(COALESCE(imp.CheckAlgorithm,''),'-',''))='MD5' THEN imp.CheckSum ELSE '' END,''),vt.Md5Hash,'') AS ChecksumMD5,
        COALESCE(NULLIF(CASE WHEN UPPER(REPLACE(COALESCE(imp.CheckAlgorithm,''),'-',''))='SHA1' THEN imp.CheckSum ELSE '' END,''),vt.Sha1Hash,'') AS ChecksumSHA1,
        COALESCE(NULLIF(CASE WHEN UPPER(REPLACE(COALESCE(imp.CheckAlgorithm,''),'-',''))='SHA256' THEN imp.CheckSum ELSE '' END,''),vt.Sha256Hash,'') AS ChecksumSHA256,
        CASE WHEN vt.ImageIndex=$RejectedImageIndex$ THEN 'Rejected' WHEN imp.SnapshotIsPending=1 THEN 'Pending' ELSE 'Active' END AS Status,
        'Arial' AS FontName, 8 AS FontSize, 0 AS FontBold, 0 AS FontItalic, 0 AS FontUnderline,
        CASE WHEN vt.ImageIndex=$RejectedImageIndex$ THEN 1 ELSE 0 END AS FontStrike,
        CASE WHEN vt.ImageIndex=$RejectedImageIndex$ THEN '#FCD12A' ELSE '#000000' END AS FontColor,
        '#FFFFFF' AS FillColor
    FROM [{0}] imp
    LEFT JOIN vTreeNodeData vt ON vt.NodeId=(
        SELECT candidate.NodeId FROM vTreeNodeData candidate
        WHERE COALESCE(NULLIF(candidate.DossierFileId,''),candidate.MD5LikeHash)=imp.DocId
          AND COALESCE(imp.SnapshotCountryCode,imp.UnifiedCountryCode,'')=REPLACE(COALESCE(NULLIF(candidate.MainCountryCode,''),'RC'),'RC','{1}')
        ORDER BY candidate.NodeId LIMIT 1)
    LEFT JOIN TreeNodeData tMain ON vt.MainNodeID=tMain.NodeId
    WHERE LOWER(COALESCE(imp.OperationAttribute,''))<>'delete'
),
OutgoingRows AS (
    SELECT
        imp.Id AS SourceXmlRowId,
        1 AS IsOutgoingOperation,
        COALESCE(tMain.OtdNumber,'') AS SectionNumber,
        COALESCE(NULLIF(TRIM(COALESCE(tMain.FileName,'')),''), '[' || COALESCE(imp.DrugRegistrationDocCode,'') || ']') AS SectionName,
        COALESCE(NULLIF(vt.FileName,''), '[' || CASE WHEN LOWER(imp.OperationAttribute)='replace' THEN COALESCE(imp.ModDocId,'') ELSE COALESCE(imp.DocId,'') END || ']') AS DocName,
        COALESCE(NULLIF(imp.DrugRegistrationDocCode,''),vt.MainDrugRegistrationDocCode,'') AS DocCode,
        COALESCE(vt.Attributes,'') AS CombinedAttrInfo,
        COALESCE(imp.OperationAttribute,'') AS OperationAttribute,
        COALESCE(imp.OperationAttribute,'') AS FileOperationType,
        COALESCE(substr(vt.SequenceInShow,1,4),'') AS SequenceIn,
        printf('%04d', imp.SnapshotSequenceNumber) AS SequenceEx,
        CASE WHEN LOWER(imp.OperationAttribute)='replace' THEN COALESCE(imp.ModDocId,'') ELSE COALESCE(imp.DocId,'') END AS DocId,
        CASE WHEN LOWER(imp.OperationAttribute)='replace' THEN COALESCE(imp.DocId,'') ELSE COALESCE(imp.ModDocId,'') END AS ModDocId,
        COALESCE(imp.SnapshotCountryCode, imp.UnifiedCountryCode, '') AS CountryCode,
        printf('%04d', imp.SnapshotSequenceNumber) AS SequenceNumber,
        CASE WHEN LOWER(imp.OperationAttribute)='delete'
             THEN COALESCE(NULLIF(imp.DocCreationDate,''),vt.DossierAddDate,'')
             ELSE COALESCE(vt.DossierAddDate,'') END AS DocCreationDate,
        CASE WHEN LOWER(imp.OperationAttribute)='delete' AND COALESCE(imp.MediaTypeCode,'')<>'' THEN imp.MediaTypeCode
             ELSE CASE
                WHEN LOWER(vt.FilePath) LIKE '%.pdf' THEN 'application/pdf'
                WHEN LOWER(vt.FilePath) LIKE '%.docx' THEN 'application/vnd.openxmlformats-officedocument.wordprocessingml.document'
                WHEN LOWER(vt.FilePath) LIKE '%.doc' THEN 'application/msword'
                WHEN LOWER(vt.FilePath) LIKE '%.xlsx' THEN 'application/vnd.openxmlformats-officedocument.spreadsheetml.sheet'
                WHEN LOWER(vt.FilePath) LIKE '%.xls' THEN 'application/vnd.ms-excel'
                WHEN LOWER(vt.FilePath) LIKE '%.xml' THEN 'application/xml'
                WHEN LOWER(vt.FilePath) LIKE '%.html' OR LOWER(vt.FilePath) LIKE '%.htm' THEN 'text/html'
                WHEN LOWER(vt.FilePath) LIKE '%.txt' THEN 'text/plain'
                WHEN LOWER(vt.FilePath) LIKE '%.jpg' OR LOWER(vt.FilePath) LIKE '%.jpeg' THEN 'image/jpeg'
                WHEN LOWER(vt.FilePath) LIKE '%.png' THEN 'image/png'
                WHEN LOWER(vt.FilePath) LIKE '%.tif' OR LOWER(vt.FilePath) LIKE '%.tiff' THEN 'image/tiff'
                ELSE ''
             END END AS MediaType,
        COALESCE(vt.FileSize,'') AS FileSize,
        COALESCE(vt.PagesCount,'') AS PagesCount,
        CASE
            WHEN LOWER(imp.OperationAttribute)='delete' AND COALESCE(imp.CheckAlgorithm,'')<>'' THEN imp.CheckAlgorithm
            WHEN COALESCE(vt.Sha256Hash,'')<>'' THEN 'SHA-256'
            WHEN COALESCE(vt.Sha1Hash,'')<>'' THEN 'SHA-1'
            WHEN COALESCE(vt.Md5Hash,'')<>'' THEN 'MD5'
            ELSE '' END AS HashAlgorithm,
        CASE
            WHEN LOWER(imp.OperationAttribute)='delete' AND COALESCE(imp.CheckSum,'')<>'' AND COALESCE(imp.CheckAlgorithm,'')<>'' THEN imp.CheckAlgorithm || ': ' || imp.CheckSum
            WHEN LOWER(imp.OperationAttribute)='delete' AND COALESCE(imp.CheckSum,'')<>'' THEN imp.CheckSum
            WHEN COALESCE(vt.Sha256Hash,'')<>'' THEN 'SHA-256: ' || vt.Sha256Hash
            WHEN COALESCE(vt.Sha1Hash,'')<>'' THEN 'SHA-1: ' || vt.Sha1Hash
            WHEN COALESCE(vt.Md5Hash,'')<>'' THEN 'MD5: ' || vt.Md5Hash
            ELSE '' END AS CheckSum,
        CASE WHEN LOWER(imp.OperationAttribute)='delete' AND UPPER(REPLACE(COALESCE(imp.CheckAlgorithm,''),'-',''))='MD5'
             THEN COALESCE(NULLIF(imp.CheckSum,''),vt.Md5Hash,'') ELSE COALESCE(vt.Md5Hash,'') END AS ChecksumMD5,
        CASE WHEN LOWER(imp.OperationAttribute)='delete' AND UPPER(REPLACE(COALESCE(imp.CheckAlgorithm,''),'-',''))='SHA1'
             THEN COALESCE(NULLIF(imp.CheckSum,''),vt.Sha1Hash,'') ELSE COALESCE(vt.Sha1Hash,'') END AS ChecksumSHA1,
        CASE WHEN LOWER(imp.OperationAttribute)='delete' AND UPPER(REPLACE(COALESCE(imp.CheckAlgorithm,''),'-',''))='SHA256'
             THEN COALESCE(NULLIF(imp.CheckSum,''),vt.Sha256Hash,'') ELSE COALESCE(vt.Sha256Hash,'') END AS ChecksumSHA256,
        CASE WHEN imp.SnapshotIsPending=1 THEN 'Pending'
             WHEN LOWER(imp.OperationAttribute)='delete' THEN 'Excluded'
             ELSE 'Replaced' END AS Status,
        'Arial' AS FontName, 8 AS FontSize, 0 AS FontBold, 0 AS FontItalic, 0 AS FontUnderline,
        1 AS FontStrike, '#D2042D' AS FontColor, '#FFFFFF' AS FillColor
    FROM [{0}] imp
    LEFT JOIN vTreeNodeData vt ON vt.NodeId=(
        SELECT candidate.NodeId FROM vTreeNodeData candidate
        WHERE COALESCE(NULLIF(candidate.DossierFileId,''),candidate.MD5LikeHash)=CASE WHEN LOWER(imp.OperationAttribute)='replace' THEN imp.ModDocId ELSE imp.DocId END
          AND COALESCE(imp.SnapshotCountryCode,imp.UnifiedCountryCode,'')=REPLACE(COALESCE(NULLIF(candidate.MainCountryCode,''),'RC'),'RC','{1}')
        ORDER BY candidate.NodeId LIMIT 1)
    LEFT JOIN TreeNodeData tMain ON vt.MainNodeID=tMain.NodeId
    WHERE LOWER(COALESCE(imp.OperationAttribute,'')) IN ('delete','replace')
)
SELECT * FROM IncomingRows
UNION ALL
SELECT * FROM OutgoingRows
ORDER BY CountryCode, SequenceNumber, SectionNumber, SectionName, SourceXmlRowId, Status
")

    ''' <summary>
    ''' Export rows for one submission, built with String.Format. {0} to {3} are header texts, {4}
    ''' is inserted unquoted, {5} selects SequenceNum, {7} is printed as '%04d', {8} names the
    ''' checksum algorithm (other values give MD5), and {6} replaces 'RC' before the country is
    ''' compared with {9}. The first part lists included files and marks them 'replace' through a
    ''' live replace operation, a non-rejected original, or a rejected file's ReplacedNodeID, in
    ''' that order. The second part lists deletes. NewPath, e.g. {7}=3, MainCTDNum '3', code 'D1',
    ''' DocId 'abc', 'x.pdf', becomes '0003\m3\3_D1_abc.pdf'. A manufacturer alone leaves attrAPI
    ''' and attrSOLVENT ''.
    ''' </summary>
    Public ReadOnly qExportXML As String = DossierFileLifecycleSql.ExpandKnownImageIndexTokens("
SELECT '{0}' as EDocCode, '{1}' as EDocId, '{2}' as EDocDateTime, 
CASE
WHEN COALESCE(nullif(vASRIn.CountryCode2,''),'RC')='RC' THEN '{6}'
ELSE vASRIn.CountryCode2
END as UnifiedCountryCode, '{3}' as RegistrationKindCode, {4} as RegistrationFileIndicator,
COALESCE(nullif(vt.DossierFileId,''),vt.MD5LikeHash) as DocId,
vt.FileName as DocName, vt.MainDrugRegistrationDocCode as DrugRegistrationDocCode,   vt.DossierAddDate as DocCreationDate,
vt.FilePath as DrugAttributeEnumText, 
CASE
WHEN '{8}'='MD5' THEN vt.Md5Hash
WHEN '{8}'='SHA-1' THEN vt.Sha1Hash
WHEN '{8}'='SHA-256' THEN vt.Sha256Hash
ELSE vt.Md5Hash
END
as CheckSum, '{8}' as CheckAlgorithm, 
printf('%04d', {7}) as SubmissionSequence,
CASE
WHEN replaceOperation.OperationId IS NOT NULL THEN 'replace'
WHEN COALESCE(nullif(vtReplacedNotRejected.DossierFileId,''),vtReplacedNotRejected.MD5LikeHash) is not null THEN 'replace'
WHEN vt.ImageIndex=$RejectedImageIndex$ AND COALESCE(vt.ReplacedNodeId,'')<>'' THEN 'replace'
ELSE 'new'
END 
as OperationAttribute,

CASE
WHEN replaceOperation.OperationId IS NOT NULL THEN COALESCE(nullif(replaceTarget.DossierFileId,''),replaceTarget.MD5LikeHash)
WHEN COALESCE(nullif(vtReplacedNotRejected.DossierFileId,''),vtReplacedNotRejected.MD5LikeHash) is not null THEN COALESCE(nullif(vtReplacedNotRejected.DossierFileId,''),vtReplacedNotRejected.MD5LikeHash)
WHEN vt.ImageIndex=$RejectedImageIndex$ AND COALESCE(vt.ReplacedNodeId,'')<>'' THEN COALESCE(nullif(vtReplacedPrevInclRejected.DossierFileId,''),vtReplacedPrevInclRejected.MD5LikeHash)
END 
as ModDocId,
CASE
    -- Both parts have values
    WHEN COALESCE(vAncAtr.FirstAncestor_ActiveSubstanceName, '') <> '' AND COALESCE(vAncAtr.FirstAncestor_AttributeMnf, '') <> ''
    THEN vAncAtr.FirstAncestor_ActiveSubstanceName || ', ' || vAncAtr.FirstAncestor_AttributeMnf
    -- Only the first part has a value
    WHEN COALESCE(vAncAtr.FirstAncestor_ActiveSubstanceName, '') <> ''
    THEN vAncAtr.FirstAncestor_ActiveSubstanceName
    -- Only the second part has a value
    WHEN '' --COALESCE(vAncAtr.FirstAncestor_AttributeMnf, '') <> ''
    THEN vAncAtr.FirstAncestor_AttributeMnf
    -- Both are empty or NULL
    ELSE '' -- Or NULL if you prefer NULL when both are empty
END AS attrAPI,

CASE
    -- Both parts have values
    WHEN COALESCE(vAncAtr.FirstAncestor_AuxiliarySubstanceName, '') <> '' AND COALESCE(vAncAtr.FirstAncestor_AttributeMnf, '') <> ''
    THEN vAncAtr.FirstAncestor_AuxiliarySubstanceName || ', ' || vAncAtr.FirstAncestor_AttributeMnf
    -- Only the first part has a value
    WHEN COALESCE(vAncAtr.FirstAncestor_AuxiliarySubstanceName, '') <> ''
    THEN vAncAtr.FirstAncestor_AuxiliarySubstanceName
    -- Only the second part has a value
    WHEN '' --COALESCE(vAncAtr.FirstAncestor_AttributeMnf, '') <> ''
    THEN vAncAtr.FirstAncestor_AttributeMnf
    -- Both are empty or NULL
    ELSE '' -- Or NULL
END AS attrSOLVENT,
vAncAtr.FirstAncestor_ActiveSubstanceName as ActiveSubstanceName,
vAncAtr.FirstAncestor_AuxiliarySubstanceName as AuxiliarySubstanceName,
vAncAtr.FirstAncestor_DrugProductName as DrugProductName,
vAncAtr.FirstAncestor_IndicationText as IndicationText,
vAncAtr.FirstAncestor_AttributeMnf as ManufacturerName,
printf('%04d', {7})||'\'||  SUBSTR('m', 1, LENGTH(vt.MainCTDNum) > 0) ||SUBSTR(vt.MainCTDNum, 1, 1) ||'\'||vt.MainCTDNum||'_'||vt.MainDrugRegistrationDocCode ||'_'|| COALESCE(nullif(vt.DossierFileId,''),vt.MD5LikeHash) || 
CASE
      WHEN INSTR(vt.FilePath, '.') = 0 THEN NULL
      ELSE '.' || REPLACE(vt.FilePath, RTRIM(vt.FilePath, REPLACE(vt.FilePath, '.', '')), '')
END as NewPath, NULL as DeleteNodeId
FROM vTreeNodeData vt 
INNER JOIN v_AllFilesSequenceRecords vASRIn ON vt.NodeId=vASRIn.NodeId AND vASRIn.isSeqIn=1
LEFT OUTER JOIN DossierFileOperations replaceOperation ON replaceOperation.OperationType='replace' AND replaceOperation.NodeId=vt.NodeId AND replaceOperation.SequenceNx IS vASRIn.SequenceNx AND replaceOperation.CancelledAt IS NULL
LEFT OUTER JOIN vTreeNodeData replaceTarget ON replaceTarget.NodeId=replaceOperation.TargetNodeId
LEFT OUTER JOIN v_ReplacementAllFirstNotRejectedNodeIds vtPrevNotRejected ON vtPrevNotRejected.FirstNotRejectedNodeId=vt.NodeID 
LEFT OUTER JOIN vTreeNodeData vtReplacedNotRejected ON vtReplacedNotRejected.NodeId=vtPrevNotRejected.OriginalNodeId AND vtReplacedNotRejected.ImageIndex<>$RejectedImageIndex$ AND vtReplacedNotRejected.ImageIndex is not null
INNER JOIN v_TopParentAttributes vAncAtr ON vAncAtr.NodeId=vt.NodeId
LEFT OUTER JOIN vTreeNodeData vtReplacedPrevInclRejected ON vt.ReplacedNodeId=vtReplacedPrevInclRejected.NodeId --Просто предыдущий по ReplacedNodeId

WHERE vASRIn.SequenceNum={5} AND coalesce(nullif(vASRIn.CountryCode2,'RC'),'{6}')='{9}'
UNION
--Добавляем удаялемые
SELECT '{0}' as EDocCode, '{1}' as EDocId, '{2}' as EDocDateTime, 
CASE
WHEN COALESCE(nullif(vASREx.CountryCode2,''),'RC')='RC' THEN '{6}'
ELSE vASREx.CountryCode2
END as UnifiedCountryCode, '{3}' as RegistrationKindCode, {4} as RegistrationFileIndicator,
COALESCE(nullif(vt.DossierFileId,''),vt.MD5LikeHash) as DocId,
vt.FileName as DocName, vt.MainDrugRegistrationDocCode as DrugRegistrationDocCode,   vt.DossierAddDate as DocCreationDate,
vt.FilePath as DrugAttributeEnumText, 
CASE
WHEN '{8}'='MD5' THEN vt.Md5Hash
WHEN '{8}'='SHA-1' THEN vt.Sha1Hash
WHEN '{8}'='SHA-256' THEN vt.Sha256Hash
ELSE vt.Md5Hash
END
as CheckSum, '{8}' as CheckAlgorithm, 
printf('%04d', {7}) as SubmissionSequence,
'delete' as OperationAttribute,
NULL as ModDocId,
CASE
        -- Both parts have values
        WHEN COALESCE(vAncAtr.FirstAncestor_ActiveSubstanceName, '') <> '' AND COALESCE(vAncAtr.FirstAncestor_AttributeMnf, '') <> ''
        THEN vAncAtr.FirstAncestor_ActiveSubstanceName || ', ' || vAncAtr.FirstAncestor_AttributeMnf
        -- Only the first part has a value
        WHEN COALESCE(vAncAtr.FirstAncestor_ActiveSubstanceName, '') <> ''
        THEN vAncAtr.FirstAncestor_ActiveSubstanceName
        -- Only the second part has a value
        WHEN '' --COALESCE(vAncAtr.FirstAncestor_AttributeMnf, '') <> ''
        THEN vAncAtr.FirstAncestor_AttributeMnf
        -- Both are empty or NULL
        ELSE '' -- Or NULL if you prefer NULL when both are empty
    END AS attrAPI,
  CASE
        -- Both parts have values
        WHEN COALESCE(vAncAtr.FirstAncestor_AuxiliarySubstanceName, '') <> '' AND COALESCE(vAncAtr.FirstAncestor_AttributeMnf, '') <> ''
        THEN vAncAtr.FirstAncestor_AuxiliarySubstanceName || ', ' || vAncAtr.FirstAncestor_AttributeMnf
        -- Only the first part has a value
        WHEN COALESCE(vAncAtr.FirstAncestor_AuxiliarySubstanceName, '') <> ''
        THEN vAncAtr.FirstAncestor_AuxiliarySubstanceName
        -- Only the second part has a value
        WHEN '' --COALESCE(vAncAtr.FirstAncestor_AttributeMnf, '') <> ''
        THEN vAncAtr.FirstAncestor_AttributeMnf
        -- Both are empty or NULL
        ELSE '' -- Or NULL
    END AS attrSOLVENT,
   
	 vAncAtr.FirstAncestor_ActiveSubstanceName as ActiveSubstanceName,
    vAncAtr.FirstAncestor_AuxiliarySubstanceName as AuxiliarySubstanceName,
    vAncAtr.FirstAncestor_DrugProductName as DrugProductName,
    vAncAtr.FirstAncestor_IndicationText as IndicationText,
    vAncAtr.FirstAncestor_AttributeMnf as ManufacturerName,
'' as NewPath, vt.NodeId as DeleteNodeId
FROM vTreeNodeData vt 
INNER JOIN v_AllFilesSequenceRecords vASREx ON vt.NodeId=vASREx.NodeId AND vASREx.isSeqIn=0
INNER JOIN v_TopParentAttributes vAncAtr ON vAncAtr.NodeId=vt.NodeId
WHERE (
    EXISTS (
        SELECT 1
        FROM DossierFileOperations deleteOperation
        WHERE deleteOperation.OperationType='delete'
          AND deleteOperation.NodeId=vt.NodeId
          AND deleteOperation.SequenceNx IS vASREx.SequenceNx
          AND deleteOperation.CancelledAt IS NULL
    )
    OR (
        LOWER(TRIM(COALESCE(vt.FileOperationType,'')))='delete'
        AND NULLIF(TRIM(vt.SequenceExGuid),'') IS vASREx.SequenceNx
        AND NOT EXISTS (
            SELECT 1
            FROM DossierFileOperations knownDelete
            WHERE knownDelete.OperationType='delete'
              AND knownDelete.NodeId=vt.NodeId
              AND knownDelete.SequenceNx IS vASREx.SequenceNx
        )
    )
) -- Не обращаемся к новым колонкам представления: старый XML-снимок остается совместимым до его обновления при открытии проекта.
AND vASREx.SequenceNum={5} AND coalesce(nullif(vASREx.CountryCode2,'RC'),'{6}')='{9}'
")


End Module
