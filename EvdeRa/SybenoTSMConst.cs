using System;

/// <summary>
/// The numbers are the values exchanged with the terminal service, so changing one changes what is
/// sent and read; only the names are free to change.
/// </summary>
public class SybenoTSMConst
{
    /// <summary>
    /// ErrorCode
    /// </summary>
    public const int RESULT_OK = 0; //OK
    public const int RESULT_DBERROR = 1; //Database Error
    public const int RESULT_BILLNOTFOUND = 2; // Adisyon Bulunamadı


    /// <summary>
    /// QuantityType
    /// </summary>
    public const int QUANTITYTYPE_PIECE = 1; //Piece
    public const int QUANTITYTYPE_KGR = 2;  // KG
    public const int QUANTITYTYPE_GR = 3; // Gram
    public const int QUANTITYTYPE_LT = 4;//Litre


    /// <summary>
    /// PaymentType
    /// </summary>
    public const int PAYMENTTYPE_CASH = 1; //PORT_ECR_CASH  Cash
    /// <summary>
    /// Each payment type is a single bit (1, 4, 8, 16, 512, 16384), and the same values appear in
    /// the PaymentType enum, so the two lists must be kept in step.
    /// </summary>
    public const int PAYMENTTYPE_CREDITCARD = 4;//PORT_ECR_CCARD  Kredi Kartı
    public const int PAYMENTTYPE_TICKETCARD = 8; //PORT_ECR_TICKET  Yemek Kartı
    public const int PAYMENTTYPE_MOBILE = 16; //PORT_ECR_MOBILE  Mobile
    public const int PAYMENTTYPE_BONUS = 512;//PORT_ECR_BONUS  Bonus
    public const int PAYMENTTYPE_OTHER = 16384; //PORT_ECR_OTHER  Other

    /// <summary>
    /// Message Type
    /// </summary>
    public const int MESSAGETYPE_QR = 1;
    public const int MESSAGETYPE_BARCODE = 2;
    public const int MESSAGETYPE_TEXT = 3;
    public const int MESSAGETYPE_LOGO = 4;

    /// <summary>
    /// Message Font Type
    /// </summary>
    public const int MESSAGEFONT_PS12 = 1;
    public const int MESSAGEFONT_PS24 = 2;
    public const int MESSAGEFONT_PS36 = 3;
    public const int MESSAGEFONT_PS42 = 4;

    /// <summary>
    /// Align Of Text
    /// </summary>
    public const int MESSAGEALIGN_CENTER = 0;
    public const int MESSAGEALIGN_LEFT = 1;
    public const int MESSAGEALIGN_RIGHT = 2;

    /// <summary>
    /// Ticket Position of User Message 
    /// </summary>
    public const int TICKETPOSITION_BEFOREMF = 0;
    public const int TICKETPOSITION_AFTERMF = 1;
    public const int TICKETPOSITION_BEFOREHEADER = 2;
    public const int TICKETPOSITION_AFTERHEADER = 3;

    /// <summary>
    /// Fatura Types
    /// </summary>
    public const int INVOICETYPE_PAPER = 0;  //Paper
    public const int INVOICETYPE_EINVOICE = 1; //E-Invoice  
    public const int INVOICETYPE_EARCHIVE = 2;  //E-Archive

    /// <summary>
    /// Ticket Types
    /// </summary>
    public const int TICKETTYPE_SLIP = 0; //Slip
    /// <summary>
    /// Ticket types are not contiguous (0, 13, 16), so checking a value against a range would
    /// accept numbers that are not ticket types.
    /// </summary>
    public const int TICKETTYPE_INVOICE = 13; //Invoice
    public const int TICKETTYPE_TICKET = 16; //Ticket


    /// <summary>
    /// Status
    /// </summary>
    public const int STATUS_OPEN = 1; //Adisyon Oluşturuldu
    public const int STATUS_PROCESSING = 2; //Ödeme Başladı.
    public const int STATUS_PAID = 3; //Ödeme Yapıldı.
    public const int STATUS_CANCEL = 4; //Ödeme İptal Edildi veya Hata Oluştu.
    public const int STATUS_CLOSED = 5; //Teslim edildi (Paid  + Receipted (Fiş İşlemleri))

    /// <summary>
    /// Cancel Reasons
    /// </summary>
    public const int CANCELREASON_OTHER = 1; // C_PKT_OTHER = other
    /// <summary>
    /// Cancel reasons start at 1; 0 matches no reason.
    /// </summary>
    public const int CANCELREASON_NOCUSTOMER = 2; // C_PKT_NOCUSTOMER = customer not found
    public const int CANCELREASON_WRONGORDER = 3; // C_PKT_WRONGORDER = wrong order
    public const int CANCELREASON_QUALITYPROBLEM = 4; // C_PKT_QUALITYPROBLEM = quality problem
    public const int CANCELREASON_LATE = 5; // C_PKT_LATE = very late order
    public const int CANCELREASON_INSUFFICIENTCREDIT = 6; // C_PKT_INSUFFICIENTCREDIT = insufficient credit
    public const int CANCELREASON_CARDPROBLEM = 7; //C_PKT_CARDPROBLEM = card blocked or problem with network
    public const int CANCELREASON_PAIDWITHTICKET = 8; // C_PKT_PAIDWITHTICKET = Paid With Ticket Card (Belirli Şirketler)



}
