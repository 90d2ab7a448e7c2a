Module modMBR

#Region "Variables declaration"

    ''' <summary>
    ''' This is the number of entries in one partition table.
    ''' </summary>
    Public Const MASTER_BOOT_RECORD_NUM As Integer = 4
    Public Const MASTER_BOOT_RECORD_SECTOR_LOCATION As Integer = 0
    Public Const BYTES_OF_MINIUM_SECTOR As Integer = 512
    ''' <summary>
    ''' This is the media descriptor value used for fixed disks.
    ''' </summary>
    Public Const MEDIA_TYPE_HARD_DISK As Integer = &HF8

    ''' <summary>
    ''' This is a single shared working entry, filled by FormatMBR and copied into drvFast for each
    ''' partition found.
    ''' </summary>
    Public MBR As MBR_INFO

#End Region

#Region "MBR_FILE_SYSTEM"

    ''' <summary>
    ''' Definição do tipo de sistema de arquivos
    ''' </summary>
    Public Enum MBR_FILE_SYSTEM_FLAGS As Integer

        ''' <summary>
        ''' Partição não utilizada
        ''' </summary>
        PARTITION_NOT_USED = &H0

        ''' <summary>
        ''' Partição de 2MB (floppy disk),tipificação FAT12
        ''' </summary>
        PARTITION_2MB_FAT12 = &H1

        ''' <summary>
        ''' Partição de 32MB (primeira partição do HD de 256MB),tipificação FAT16，tabela de arquivos até 65,536 partições
        ''' </summary>
        PARTITION_32MB_FAT16_CHS = &H4

        ''' <summary>
        ''' Partição de 2GB (partição máxima do HD de 2GB),tipificação FAT16，tabela de arquivos até 65,536 partições
        ''' </summary>
        PARTITION_2GB_FAT16_CHS = &H6

        ''' <summary>
        ''' Partição de 2GB (partição máxima do HD de 2GB),tipificação FAT16，tabela de arquivos até 2,147,483,647 partições
        ''' </summary>
        PARTITION_2GB_FAT16_LBA = &HE

        ''' <summary>
        ''' Partição NTFS，tipificação para as seguintes tabelas de arquivos:2KB/File,8GB ,4KB/File，16GB,16KB/File - maior que 16GB，tabela de arquivos até 35,184,372,088,832 partições
        ''' </summary>
        PARTITION_NTFS = &H7

        ''' <summary>
        ''' Partição estendida (2GB de partição fora do primeiro HD de 2GB),da forma CHS ou LBA,tabelas de arquivos a acordado
        ''' </summary>
        PARTITION_2GB_EXPANDED_CHS = &H5

        ''' <summary>
        ''' ~2TB de Partição estendida (2GB además de la partición del primer disco de 4GB),en forma de LBA,tabela de archivos está de acuerdo
        ''' </summary>
        PARTITION_2TB_EXPANDED_LBA = &HF

        ''' <summary>
        ''' Partição estendida
        ''' </summary>
        PARTITION_EXPAND = &HFF

        ''' <summary>
        ''' Partição de 16GB,tipo de FAT32，sistema padrão antigo de arquivos do Win98,tabela de arquivos será interpretado como um número de sectores,o resto é a forma de um pacote,o tamanho de todas as partições não pode exceder o limite da tabela de arquivos (64K*16K=1GB) o tamanho de imposição,e não suporta mais de 2GB partições de arquivos
        ''' </summary>
        PARTITION_2GB_FAT32_CHS = &HB

        ''' <summary>
        ''' Partição com mais de 8G,tipo FAT32，tradução da tabela de arquivos é o mesmo que 0BH (o valor máximo de 16K*2G=32GB),para endereços de setorH 13 ~ 15 para determinar o tamanho do arquivo quando a leitura de leitura de compensação LBA,através da forma de leitura de disco por LBA,a partição superior para pérolas não há limite de tamanho límpido +2GB（interruptor de disco é limitada a espaço em disco,os arquivos de grandes dimensões não podem estar em partições múltiplas),usado em sistemas Win98 SP2 (FAT32 nenhuma tabela CLUSTER Bitmai),adicionado o ponto de partição FAT32 e sector de registos de disco（nível do sector),armazenamento algum dano nos dados gravados
        ''' </summary>
        PARTITION_2TB_FAT32_LBA = &HC

        '''<summary>
        ''' Partição do tipo de FAT32，sistema padrão antigo de arquivos do Win98,tabela de arquivos será interpretado como um número de sectores,o resto é a forma de um pacote,o tamanho de todas as partições não pode exceder o limite da tabela de arquivos (64K*16K=1GB) o tamanho de imposição,e não suporta mais de 2GB partições de arquivos
        '''</summary>
        PARTITION_FAT32 = &HA

    End Enum


    ''' <summary>
    ''' Definição da opção de partição Activa
    ''' </summary>
    Public Enum PARTITION_ACTIVE_FLAGS

        ''' <summary>
        ''' Partição Activa
        ''' </summary>
        PARTITION_ACTIVE

        ''' <summary>
        ''' Partição não Activa
        ''' </summary>
        PARTITION_NOT_ACTIVE

        ''' <summary>
        ''' Partição função Indefinida
        ''' </summary>
        PARTITION_NOT_DEFINED

    End Enum

#End Region

#Region "MBR-struct"

    ''' <summary>
    ''' Master Boot Record,o registro de setor principal de arranque do sistema é uma estrutura de dados de bit armazenado em VFAT16 / FAT32 e NTFS sistemas de arquivos de partição do disco rígido definida pelo tamanho físico de um setor (Norma HDD de 512 bytes por setor),os registros de todas as partições do disco rígido.
    '''  Partição mestre primaria composto pela informação (também chamado de tabela de partição),e as partições principais contêm informações sobre a partição de cada disco.Desde que a tabela de partições que contêm as informações do disco para cada partição,o sistema só sabe,onde o começo,onde termina para cada partição.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Structure MASTER_BOOT_RECORD

        ''' <summary>
        ''' Tamanho total es de 512 bytes:Master Boot Record（部份）bootCode[0 - 445]
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=446)> _
        Public bootCode() As Byte

        ''' <summary>
        ''' PARTIÇÃO MESTRA PRIMÁRIA (MPT) de estrutura da informação,a menor unidade é de 1 byte,a estrutura da partição primária de informação da tabela 4-byte consistem沿向（Em geral,a tabela de partição principal tem uma correspondência com cada partição de informações)
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MASTER_BOOT_RECORD_NUM)> _
        Public wMPT() As MAIN_PARTITION_TABLE

        ''' <summary>
        ''' Número de identificação de erro byte
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
        Public endSignature() As Byte

        ''' <summary>
        ''' Inicializar todos os dados
        ''' </summary>
        Public Sub Initialize()

            ' The upper bounds give 446, 4 and 2 elements, matching the SizeConst values used for
            ' marshalling.
            ReDim bootCode(445)
            ReDim wMPT(MASTER_BOOT_RECORD_NUM - 1)
            ReDim endSignature(1)

        End Sub

    End Structure

    ''' <summary>
    ''' Dados da estrutura de 4 bytes da tabela de partição principal do contêiner tabela de informações sobre uma partição
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Structure MAIN_PARTITION_TABLE

        ''' <summary>
        ''' Partição principal de cada tabela de 4 bytes情报的第1个字节用来标识该主分区是否为活动的或者引导的分区。00H表示该主分区不活动。80H表示该主分区为活动的。除此之外的任何数字都是错误的。
        ''' </summary>
        Public activeFlags As Byte

        ''' <summary>
        ''' Número de cabeça de início da partição (0-indexed)
        ''' </summary>
        Public startHeads As Byte

        ''' <summary>
        ''' Número de setor de partição (1-indexed)
        ''' </summary>
        Public startSCA As Byte

        ''' <summary>
        ''' Cilindro começo número da partição (0-indexed)
        ''' </summary>
        Public startSCB As Byte

        ''' <summary>
        ''' Partição Tipo identifica
        '''    Código Tipo System (byte-byte):
        '''    00              可能为操作系统别无分区空间, 从未使用过
        '''    01              DOS 12-bit的分区，用于基于DOS文件系统
        '''    04              DOS 16-bit的分区，用于基于DOS文件系统,Partição 32MB (tamanho da partição removível)
        '''    05              DOS 3.3 或后期的扩展分区，用于基于DOS文件系统
        '''    06              DOS 3.31或后期的更大的16-bit的分区,用于基于DOS文件系统
        '''    07              Partição do computador baseado em NTFS sistema de arquivos
        '''    0B              Partição FAT32 para o sistema de arquivos do computador baseado
        ''' </summary>
        Public partitionType As Byte

        ''' <summary>
        ''' Número de cabeça de parada da partição
        ''' </summary>
        Public stopHeads As Byte

        ''' <summary>
        ''' Número de setor final da partição
        ''' </summary>
        Public stopSCA As Byte

        ''' <summary>
        ''' Cilindro final no número de partições
        ''' </summary>
        Public stopSCB As Byte

        ''' <summary>
        ''' Partição principal inicia antes da partição de disco rígido fora do número de setores（A32位 - byte）
        ''' </summary>
        Public offsetSectorA As Byte

        ''' <summary>
        ''' The offset bytes are stored least significant first, A through D.
        ''' </summary>
        Public offsetSectorB As Byte

        Public offsetSectorC As Byte

        Public offsetSectorD As Byte

        ''' <summary>
        ''' Total de setores ocupados nesta partição principal (Um32位 - bit)
        ''' </summary>
        Public sectorVolumeA As Byte

        ''' <summary>
        ''' The length bytes are stored least significant first, A through D.
        ''' </summary>
        Public sectorVolumeB As Byte

        Public sectorVolumeC As Byte

        Public sectorVolumeD As Byte

    End Structure

#End Region

#Region "MBR_INFO"

    ''' <summary>
    ''' Registros de Arranque principal (MBR)
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Structure MBR_INFO

        ''' <summary>
        ''' Nome do volume
        ''' </summary>
        Dim volumeName As String

        ''' <summary>
        ''' Ativa Opção de Partição
        ''' </summary>
        Dim activeFlags As PARTITION_ACTIVE_FLAGS

        ''' <summary>
        ''' Número de cabeça de início da partição (0-indexed)
        ''' </summary>
        Dim startHeads As Byte

        ''' <summary>
        ''' A partição principal inicie o número do setor (1-indexed)
        ''' </summary>
        Dim startSectors As Byte

        ''' <summary>
        ''' Cilindro nº da partição principal (1-indexed)
        ''' </summary>
        Dim startCylinders As Integer

        ''' <summary>
        ''' Definição do tipo de sistema de arquivos
        ''' </summary>
        Dim partitionType As MBR_FILE_SYSTEM_FLAGS

        ''' <summary>
        ''' Número de cabeça de parada da partição principal (0-indexed)
        ''' </summary>
        Dim stopHeads As Byte

        ''' <summary>
        ''' O número da parada do setor (1-indexed)
        ''' </summary>
        Dim stopSectors As Byte

        ''' <summary>
        ''' Parada Cilindro numero de partição principal (1-indexed)
        ''' </summary>
        Dim stopCylinders As Integer

        ''' <summary>
        ''' Uma partição primária de setor deslocamento quanto ao absoluto nº do setor do disco (LBA)
        ''' </summary>
        Dim logicalStartSectors As Int64

        ''' <summary>
        ''' Total de setores ocupados nesta partição principal
        ''' </summary>
        Dim logicalSectorsVolume As Int64

        ''' <summary>
        ''' Numeros de setores absolutos da Leitura do arquivo
        ''' </summary>
        Dim absoluteSectorsNum As Int64

        ''' <summary>
        ''' Integridade verificada
        ''' </summary>
        Dim bIntegrity As Boolean

        ''' <summary>
        ''' Initialize todos os dados
        ''' </summary>
        Public Sub Initialize()

            ' Nothing resets each field to its default of zero or False.
            volumeName = Nothing
            ' PARTITION_ACTIVE is the enum's zero value, so it is also the default.
            activeFlags = PARTITION_ACTIVE_FLAGS.PARTITION_ACTIVE
            startHeads = Nothing
            startSectors = Nothing
            startCylinders = Nothing
            partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NOT_USED
            stopHeads = Nothing
            stopSectors = Nothing
            stopCylinders = Nothing
            logicalStartSectors = Nothing
            logicalSectorsVolume = Nothing
            absoluteSectorsNum = Nothing
            bIntegrity = Nothing

        End Sub

    End Structure

#End Region

    ''' <summary>
    ''' Leitura de Registros de Arranque principal (MBR),para obter informações principais na partição (MPT) (Leitura de dados FAT32 Raiz usada)
    ''' </summary>
    ''' <returns>resultados retornados：
    '''0 - Leitura concluída com sucesso
    '''-1 - Erro de leitura ou o setor não contém um MBR válido
    '''</returns>
    Public Function GetMBR(ByVal fileSectorNumMBR As Int64, _
                         ByVal pDrive As Integer) As Integer

        Dim getBuffer As Byte()
        Dim GetMBR_FLAG As Integer = -1

        Dim bIsMBR, bIsNTFS, bIsFAT32 As Boolean
        Dim getNum As Integer

        Try

            Dim partitionStatus As MBR_FILE_SYSTEM_FLAGS

            ' The buffer is one sector long, but the checks read up to index 511. A sector size
            ' below 512 throws, and the catch turns that into -1.
            getBuffer = New Byte(drvFast(pDrive).bytesPerSector - 1) {}

            ' The file pointer is a byte offset, so the sector number is scaled. For example,
            ' sector 2048 × 512 = 1,048,576.
            If FxSetFilePointer(hDisk, _
                                fileSectorNumMBR * drvFast(pDrive).bytesPerSector, _
                                0) = False Then
                ErrInfo &= "modMBR<GetMBR>: Some errors have been occured while setting file pointer" & vbCrLf

                Return GetMBR_FLAG
            End If

            If ReadFile(hDisk, _
                        getBuffer, _
                        drvFast(pDrive).bytesPerSector, _
                        0, _
                        0) = 0 Then
                ErrInfo &= "modMBR<GetMBR>: Some errors have been occured while reading sector data" & vbCrLf

                Return GetMBR_FLAG
            End If

            If bShowLog Then
                ErrInfo &= vbCrLf & "modMBR<GetMBR>: MBR Sector Number = " & fileSectorNumMBR & vbCrLf
                Call SaveToLogWithData(getBuffer, pDrive)
            End If

            'Verifique o formato do disco típica da Multi-Partição Registro de Arranque principal (MBR) Fim do valor da assinatura é ：55 AA 
            'Disco último byte assinatura logo begin 446（0 A 445）disco é byte Assinatura 0x55，Seguido pela última 1 Um para 0xAA （byte subscrito é o 510、511)
            bIsMBR = (getBuffer(510) = 85) And (getBuffer(511) = 170) And (getBuffer(446) = 128 Or getBuffer(446) = 0) And (getBuffer(462) = 128 Or getBuffer(462) = 0) And (getBuffer(478) = 128 Or getBuffer(478) = 0) And (getBuffer(494) = 128 Or getBuffer(494) = 0)

            '3 - adição de Disco Boot - Record (Appended Boot Record) verificaçao de typos de formatação adicionada Boot Record 
            'A adição de Disco Boot-Record para o Formato 3，typos adicionado record de arranque são os seguintes：
            'Em NTFS sistema de ficheiros do disco iniciar registo de adição do que segue uma descrição do tipo
            'O exemplo a seguir é um registro de arranque adição de NTFS quando os byte são estes
            '(titulo das informações do arquivo principal (MFT, com o nome de $ MFT)，especificado no MFT)
            'Tem a seguinte string de bytes （41 individual Byte）：
            ' 4E 54 46 53 20 20 20 20 20 00 02 00 00 00 00 00 00 F8 00 00 00 00 00 00 3f 00 ff 00 3f 00 00 00

            '0 ~ 2byte 是跳转到引导指令,第3 - 10byte 是文件的系統标识,The following three types of starting byte codes are:
            '①typical boot record FAT16 of	EB3C90
            '②typical boot record FAT3 of		EB5890
            '③typical boot record NTFS of		EB52906E 

            bIsNTFS = ((getBuffer(3) = 78) And (getBuffer(4) = 84) And (getBuffer(5) = 70) And (getBuffer(6) = 83))
            ' The bytes at offset 82 are compared with fixed values in the same way, and a match
            ' also rejects the sector.
            bIsFAT32 = (getBuffer(82) = 70) And (getBuffer(83) = 65) And (getBuffer(84) = 84) And (getBuffer(85) = 51) And (getBuffer(86) = 50)

            'Escolher um desses formatos de disco de caso，é junta o disco do ou no disco fixo
            If (bIsMBR = True) And (bIsNTFS = False) And (bIsFAT32 = False) Then
                ' The working entry is cleared once per table sector, not once per entry.
                MBR.Initialize()
            Else
                Return GetMBR_FLAG
            End If

            'Formato MBR começa a partir deste ponto
            '==========================================================================================
            'Obter tabela Master Primary information，该分区数据，disco rígido sobre o parceiro primário do formato Para obter a informação,
            ' Com o MBR 64 bytes de informações (4 primárias tabela de informações partição，4 x 16bytes = 64bytes)

            'Número capa 0	~	3	Offset 446byte		1０ Partição Primária
            'Número capa 1	~	3	Offset 462byte		2０ Partição Primária  
            'Número capa 2	~	3	Offset 478byte		3０ Partição Primária
            'Número capa 3	~	3	Offset 494byte		4０ Partição Primária

            'Ao ler as informações de partição de disco partição primária de cada Tabela，Encontrar a informação da partição principal é toda 0 a partição primária pode ser usado，Outra informação da partição principal é activa、inactivo、já ocupada？

            For getNum = 0 To MASTER_BOOT_RECORD_NUM - 1

                'obtem um MBR e carrega o MBR, o'MBR' assinado de acordo com a estrutura de dados extraídos da informação para cada um MBR
                partitionStatus = FormatMBR(getBuffer, getNum, MBR)

                ' An unused entry adds no partition; the entries after it are still read.
                If partitionStatus = MBR_FILE_SYSTEM_FLAGS.PARTITION_NOT_USED Then
                    'Pule a entrada
                    Continue For

                ElseIf partitionStatus = MBR_FILE_SYSTEM_FLAGS.PARTITION_EXPAND Then
                    'Disk Partitioning contém várias partições estendidas têm de ser recursivas para obter os dados contidos em todas as partições

                    'Encontrar o estabelecido predefinido disco rígido partições principais do setor físico no disco de cálculo，é obter a segmentação de partições adicionais de mesma'ld é sobre o Absolute Sector No. Combinação Setor Logic deslocável nº baseado na informação setorLOCATION partição principal actual
                    'Para calcular a rede partição principal estendida do setor physical location，Setor Lógico local com a partição principal（absoluto sector no.+ sector lógico localização Combinação dos sectores＋partição estendida de localização sector lógico do sector)
                    'Obter pela informação, sector da partição principal estender sector lógico，Estendendo o setor lógic do disco rígido na Partição Cabeça Sector Number。

                    'computar a partição estendida com disco rígido do setor físico number utilizando partição do Estágio Sector numero do disco rígido
                    Dim pSector As Int64 = drvFast(pDrive).MBR(0).absoluteSectorsNum

                    'partição estendida do setor físico number para cada partição de cálculo com a sobreposição da posição estendida setor lógico da parcela do setor físico number. cada partição de setor lógico representa endereço é o escritório da partição extendido
                    For i As Integer = 0 To pPartFast - 1
                        pSector += drvFast(pDrive).MBR(i).logicalStartSectors + drvFast(pDrive).MBR(i).logicalSectorsVolume
                    Next

                    'Continue a ler disco aumentar o conteúdo dos dados principal partição setor lógico deve passer a numeração física do sector al rede atual Physical Sector Número etc é disco Physical Sector Más lógica do número das partições 
                    'Pode acontecer que a partição Herbert principal estendido eo sector lógico como discos físicos obtido neste caso, dados preservação do Setor Lógico correlativo podem ser omitidos
                    'Executar sempre o programa, tentando obter local físico dados do setor em B2 parição principal setor lógico
                    GetMBR(pSector, pDrive)


                Else


                    ' absoluteSectorsNum holds the sector of the table this entry came from, and
                    ' its start sector is relative to it. Assigning the structure copies it, so
                    ' later changes to MBR do not alter the stored element.
                    MBR.absoluteSectorsNum = fileSectorNumMBR
                    ' pPartFast is the running count for the whole disk, across recursive calls.
                    ' It is the shared index into the MBR, DBR, MFT, TABLE and name arrays.
                    pPartFast += 1
                    drvFast(pDrive).dskPartNum = pPartFast
                    ReDim Preserve drvFast(pDrive).MBR(pPartFast - 1)
                    drvFast(pDrive).MBR(pPartFast - 1) = MBR

                    ' The boot sector's absolute address is the table sector plus the relative
                    ' start. For example, 0 + 2048 = 2048.
                    If GetDBR(fileSectorNumMBR + MBR.logicalStartSectors, _
                            fileSectorNumMBR, _
                            pDrive) <> -1 Then

                        ReDim Preserve drvFast(pDrive).DBR(pPartFast - 1)
                        drvFast(pDrive).DBR(pPartFast - 1) = DBR
                        'é uma extensão livros de capa do sistema de arquivos armazenados DBR de informação de partição estendida，
                        ' Porque o DBR está corrompido os resultados podem ser tais que não pode ser duplicado cada camada adição estrutura de disco partição com informações de partição primária da informação estendida DBR correcta
                        'o DBR pertence a partição extendido da informação
                        'Geralmente a informação primária MBR MPT essas partições estendidas de informação não existem，Dessa partição MPT informações que contêm informações DBR Partizgions estendidas de conformidade com o respeitável
                        'Assim a 4 º do MBR partição estendida de informações de partição do disco pode ser corrigido brevemente
                        'NTFS sistema de partição de informação auxiliar de dados para o armazenamento de MFT
                        If getNum > 0 Then

                            drvFast(pDrive).MBR(pPartFast - 1).absoluteSectorsNum = DBR.absoluteSectorsNum
                            drvFast(pDrive).MBR(pPartFast - 1).logicalStartSectors = 0

                        End If

                        If DBR.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then

                            ' VB's Or does not short-circuit, so both GetMFT calls on each side
                            ' always run. The MFT stored below is whatever the last call left,
                            ' and it is stored only when all four reads succeed: first the primary
                            ' table, then the mirror. The sector is partition start + startLcnMFT
                            ' × sectorsPerCluster, with the other record a further
                            ' sectorsPerFileRecord on. For example, start 2048, LCN 786,432 and 8
                            ' sectors per cluster give 6,293,504.
                            If GetMFT(fileSectorNumMBR + MBR.logicalStartSectors + DBR.startLcnMFT * DBR.sectorsPerCluster + DBR.sectorsPerFileRecord, False, pDrive) = -1 _
                                Or GetMFT(fileSectorNumMBR + MBR.logicalStartSectors + DBR.startLcnMFT * DBR.sectorsPerCluster, True, pDrive) = -1 Then

                            ElseIf GetMFT(fileSectorNumMBR + MBR.logicalStartSectors + DBR.mirrorStartLcnMFT * DBR.sectorsPerCluster + DBR.sectorsPerFileRecord, False, pDrive) = -1 _
                                Or GetMFT(fileSectorNumMBR + MBR.logicalStartSectors + DBR.mirrorStartLcnMFT * DBR.sectorsPerCluster, True, pDrive) = -1 Then

                            Else
                                ReDim Preserve drvFast(pDrive).MFT(pPartFast - 1)
                                drvFast(pDrive).MFT(pPartFast - 1) = MFT
                            End If

                        ElseIf CheckTableFAT32AndBackup(fileSectorNumMBR + MBR.logicalStartSectors + DBR.reservedSectors) <> -1 Then

                            'Caso FAT32 sistema dos dados TABELA pode não preservar o número de dados do setor afectado da tabela dos ficheiros pode verificar e corrigir o sector da tabela principal de ficheiros do mesmo número de partições estendidas,
                            'SECTOR NUMBER = <Absoluto localização do disco rígido sector physical number> + <partição do sector physical address lógico + DBR do sector （ número de setores reservados）
                            'Usmat2（setor hex 02） do setor físico para partição USMAT2（0B） Isto é atual por exemplo，tabela de arquivos sector physical number é：00000002 + 000008E5 = 000008E7 (2279)
                            ReDim Preserve drvFast(pDrive).TABLE(pPartFast - 1)
                            'Conversão de formato inessencial: <endereço do setor de arquivos no sector físico number+ Número do sector do físico do disco rígido> << 1 ，
                            'Para crescente número sector grau de configuração de 2x
                            'Por exemplo, o número de partições USMAT2 o sector da tabela de arquivos é：00000002 + 000008E5 = 000008E7 (2279)，
                            'Sector físico de formatação，ler sector Formatação = Número do setor físico ＊2 = 000008E7 ＊2 = 0000047CE (4558)

                            drvFast(pDrive).TABLE(pPartFast - 1).tableHeadSectorFAT32 = _
                                       drvFast(pDrive).MBR(pPartFast - 1).absoluteSectorsNum + _
                                       drvFast(pDrive).MBR(pPartFast - 1).logicalStartSectors + _
                                       drvFast(pDrive).DBR(pPartFast - 1).reservedSectors

                            'Conversão de formato inessencial：<endereço do sector físico do número de setores de arquivos + Número de sectores de diretório raiz da partição USMAT2 é Tabela de arquivos Sector físico Número + (Tabela de ficheiros de setores por tabela de FAT32 + Número de setores por tabela de FAT32) 
                            '（(0x1D8CC8 + 0xDE0) * 2) = 0x3B3518
                            drvFast(pDrive).TABLE(pPartFast - 1).sectorNumRootFolderFAT32 = drvFast(pDrive).TABLE(pPartFast - 1).tableHeadSectorFAT32 + drvFast(pDrive).DBR(pPartFast - 1).numberFAT32Table * drvFast(pDrive).DBR(pPartFast - 1).sectorsPerFAT32Table

                        End If

                    End If

                    Dim i As Integer

                    ' On an exit here, i is the index of the logical disk whose serial matches
                    ' this boot sector. The name, file system and label below are read at that
                    ' index. With no match (a partition without a drive letter) i ends at
                    ' pointLogicalDisk and the fallback texts below are used.
                    For i = 0 To myComputer.myDisk(pDrive).pointLogicalDisk - 1

                        If DBR.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then

                            If myComputer.myDisk(pDrive).volumeSerialNumber(i) = DBR.volumeNumberNTFS Then
                                Exit For
                            End If

                        ElseIf DBR.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then

                            ' The FAT32 serial is held as a hexadecimal string, so it is parsed in
                            ' base 16 before comparing.
                            If Convert.ToInt64(myComputer.myDisk(pDrive).volumeSerialNumber(i), 16) = DBR.volumeNumberFAT32 Then
                                Exit For
                            End If

                        End If

                    Next

                    'Armazenar o nome do disco, ponto de montagem
                    ReDim Preserve drvFast(pDrive).dskName(pPartFast - 1)
                    'Disco rígido VHD Physical No hay Nombre，Por lo que aquí el Nombre se convierte Vacia
                    If i < myComputer.myDisk(pDrive).pointLogicalDisk Then
                        drvFast(pDrive).dskName(pPartFast - 1) = myComputer.myDisk(pDrive).diskName(i)
                    Else
                        drvFast(pDrive).dskName(pPartFast - 1) = ""
                    End If

                    'Guardar o nome do tipo de sistema de arquivos
                    ReDim Preserve drvFast(pDrive).dskPartFormat(pPartFast - 1)

                    If i < myComputer.myDisk(pDrive).pointLogicalDisk Then
                        drvFast(pDrive).dskPartFormat(pPartFast - 1) = myComputer.myDisk(pDrive).FileSystem(i)
                    Else
                        ' Without per-volume data, fixed fallback texts from lanWMI are used for
                        ' the format and the label.
                        drvFast(pDrive).dskPartFormat(pPartFast - 1) = lanWMI(1)
                    End If

                    'Guardar o nome sistema de arquivos
                    ReDim Preserve drvFast(pDrive).dskVolume(pPartFast - 1)

                    If i < myComputer.myDisk(pDrive).pointLogicalDisk Then
                        drvFast(pDrive).dskVolume(pPartFast - 1) = myComputer.myDisk(pDrive).diskVolumeLabel(i)
                    Else
                        drvFast(pDrive).dskVolume(pPartFast - 1) = lanWMI(0)
                    End If

                    'Guardar o tamanho da tabela de arquivos
                    ReDim Preserve drvFast(pDrive).dskTotalSize(pPartFast - 1)

                    ' A checked entry is sized from its own length × bytes per sector. For
                    ' example, 1,000,000 × 512 = 512,000,000 bytes, logged as 0.5G. Otherwise the
                    ' whole disk's sector count is used.
                    If MBR.bIntegrity Then
                        drvFast(pDrive).dskTotalSize(pPartFast - 1) = drvFast(pDrive).MBR(pPartFast - 1).logicalSectorsVolume * drvFast(pDrive).bytesPerSector
                        ErrInfo &= "Disk " & pDrive.ToString & " " & drvFast(pDrive).dskVolume(pPartFast - 1) & " (" & drvFast(pDrive).dskName(pPartFast - 1) & ") " & Format(drvFast(pDrive).dskTotalSize(pPartFast - 1) / (1024 * 1024 * 1024), "##,#0.0") & "G " & drvFast(pDrive).dskPartFormat(pPartFast - 1) & " OK" & vbCrLf
                    Else
                        drvFast(pDrive).dskTotalSize(pPartFast - 1) = drvFast(pDrive).tSectors * drvFast(pDrive).bytesPerSector
                        ErrInfo &= "Disk " & pDrive.ToString & " " & drvFast(pDrive).dskVolume(pPartFast - 1) & " (" & drvFast(pDrive).dskName(pPartFast - 1) & ") " & Format(drvFast(pDrive).dskTotalSize(pPartFast - 1) / (1024 * 1024 * 1024), "##,#0.0") & "G " & drvFast(pDrive).dskPartFormat(pPartFast - 1) & vbCrLf
                    End If

                End If

            Next

            ' 0 is returned only after all four entries have been handled.
            Return 0

        Catch ex As Exception
            ' Any exception, including index errors from short buffers or arrays, is logged and
            ' ends with -1.
            ErrInfo &= "modMBR<GetMBR>: " & ex.ToString & vbCrLf
        End Try

        Return GetMBR_FLAG

    End Function

    ''' <summary>
    ''' Formatado infomação principal da partição
    ''' </summary>
    ''' <returns>Partition type</returns>
    Public Function FormatMBR(ByVal sectorBuffer As Byte(), ByVal Main_Partition_Num As Integer, ByRef formatData As MBR_INFO) As MBR_FILE_SYSTEM_FLAGS
        ' This is the default result. An exception leaves whatever type was set before it.
        FormatMBR = MBR_FILE_SYSTEM_FLAGS.PARTITION_NOT_USED

        Try
            ' The structure covers 446 + 4 × 16 + 2 = 512 bytes, so the buffer must hold at least
            ' that many.
            Dim bootRecord As New MASTER_BOOT_RECORD

            bootRecord.Initialize()
            bootRecord = ByteToStruct(sectorBuffer, bootRecord.GetType)


            '1、partição principal básica do tipo de estrutura de informação primária
            'obter informações do byte estrtura de informação para a partição principal
            Select Case bootRecord.wMPT(Main_Partition_Num).partitionType
                Case MBR_FILE_SYSTEM_FLAGS.PARTITION_NOT_USED
                    'Partição não utilizada
                    formatData.partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NOT_USED

                    ' An empty entry returns before the flag, CHS and LBA fields are filled.
                    ' formatData keeps whatever values it held before.
                    Return FormatMBR

                Case &H7
                    '7 - NTFS Partição
                    formatData.partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS

                    FormatMBR = formatData.partitionType

                Case &HB
                    '11 - Partição FAT32
                    formatData.partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32

                    FormatMBR = formatData.partitionType

                Case &HC
                    '12 - Partição FAT32
                    formatData.partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32

                    FormatMBR = formatData.partitionType

                Case 27, 28
                    '27, 28 - Partição FAT32
                    formatData.partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32

                    FormatMBR = formatData.partitionType

                Case &H5, &HF
                    '2GB - (2TB-2GB de tamanho) extensão da tabela de arquivos 
                    formatData.partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_EXPAND

                    FormatMBR = formatData.partitionType

                ' Unknown types still have their fields parsed below, but the result stays
                ' PARTITION_NOT_USED.
                Case Else
                    'Outros, partição não usada
                    formatData.partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NOT_USED

                    FormatMBR = formatData.partitionType

            End Select

            '4、nome da partição principal não inicio endereços de partição，activo？
            If bootRecord.wMPT(Main_Partition_Num).activeFlags = &H80 Then
                '1 - Partição Ativa
                formatData.activeFlags = PARTITION_ACTIVE_FLAGS.PARTITION_ACTIVE
            ElseIf bootRecord.wMPT(Main_Partition_Num).activeFlags = 0 Then
                '0 - Partição Inactivo
                formatData.activeFlags = PARTITION_ACTIVE_FLAGS.PARTITION_NOT_ACTIVE
            Else
                '2 - Partição Indefinida
                formatData.activeFlags = PARTITION_ACTIVE_FLAGS.PARTITION_NOT_DEFINED

                Return MBR_FILE_SYSTEM_FLAGS.PARTITION_NOT_USED
            End If


            'A cabeça da capa para baixo、setorregistro de partições de formatação é geralmente fixado，
            '0x00，0x03，0x00
            '0x51，0x09，0x06
            '0x00，0x02，0x00
            'Os preceitos acima das partições de formatação não mudam，Alterações Cylinder１ido automático se um número de série acrescentado ao transformar a partição é o valor deslocando 2 bits
            '1、Número de diante altura da capa
            formatData.startHeads = bootRecord.wMPT(Main_Partition_Num).startHeads
            '2、número actual do sector nes el cylindro (Número de sectores del disco rígido, tener un bit 6 longitud del valor del conjunto)
            formatData.startSectors = CByte(bootRecord.wMPT(Main_Partition_Num).startSCA And &H3F)
            '3、actual cilindro número（Valor de número de Cilindro del disco rígido　＊　Número de cabezas del disco rígido ＊ numero de sector del disco rígido　＋　numero de cabezas del disco rígido ＊　numero de sector del disco rígido　＋　numero de sectores del disco rígido é Valor limite Para determinar el número de Partición (10bit) Valor representativo（Ansistring(3 Valores máximos representativos)　＋　2 Numeros de bits (9）＋　1　Número de bits (7)）Que es el número de sector physics，se puede extender al más grande）
            formatData.startCylinders = (bootRecord.wMPT(Main_Partition_Num).startSCA And &HC0) * &H4 + bootRecord.wMPT(Main_Partition_Num).startSCB

            '5、partição principal de parada再头号
            formatData.stopHeads = bootRecord.wMPT(Main_Partition_Num).stopHeads
            '6、partição principal de parada再扇区号
            formatData.stopSectors = CByte(bootRecord.wMPT(Main_Partition_Num).stopSCA And &H3F)
            '7、partição principal de parada再柱面号
            formatData.stopCylinders = (bootRecord.wMPT(Main_Partition_Num).stopSCA And &HC0) * &H4 + bootRecord.wMPT(Main_Partition_Num).stopSCB

            '3、ピリオド始点のアドレス(相対アドレス)
            formatData.logicalStartSectors = CLng(bootRecord.wMPT(Main_Partition_Num).offsetSectorA) + CLng(bootRecord.wMPT(Main_Partition_Num).offsetSectorB) * &H100 + CLng(bootRecord.wMPT(Main_Partition_Num).offsetSectorC) * &H10000 + CLng(bootRecord.wMPT(Main_Partition_Num).offsetSectorD) * &H1000000
            '4、ピリオドのセクタ数
            formatData.logicalSectorsVolume = CLng(bootRecord.wMPT(Main_Partition_Num).sectorVolumeA) + CLng(bootRecord.wMPT(Main_Partition_Num).sectorVolumeB) * &H100 + CLng(bootRecord.wMPT(Main_Partition_Num).sectorVolumeC) * &H10000 + CLng(bootRecord.wMPT(Main_Partition_Num).sectorVolumeD) * &H1000000

            'Integridade verificada
            MBR.bIntegrity = True

        Catch ex As Exception
            ErrInfo &= "modMBR<FormatMBR>: " & ex.ToString & vbCrLf
        End Try

        Return FormatMBR

    End Function

    ''' <summary>
    ''' Estruturas de Bytes para Converter os Dados do Disco
    ''' </summary>
    Public Function ByteToStruct(ByVal dataBuffer As Byte(), ByVal structType As Type) As MASTER_BOOT_RECORD

        ' The copy length comes from the structure's marshalled size, not from the buffer length.
        Dim bufferHandle As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(structType))
        Marshal.Copy(dataBuffer, 0, bufferHandle, Marshal.SizeOf(structType))

        ' PtrToStructure builds managed arrays from the unmanaged block. Freeing the block
        ' afterwards leaves the returned structure intact.
        Dim result = Marshal.PtrToStructure(bufferHandle, structType)
        Marshal.FreeHGlobal(bufferHandle)

        ' The result is returned as MASTER_BOOT_RECORD, so structType must be that type.
        Return result

    End Function

End Module
