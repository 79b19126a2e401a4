/*
 * Contact data for a person or company: names, salutation, gender, title, email, phone, mobile,
 * fax, date of birth, picture, website, birthplace and nationality, plus a nested Address. Every
 * field except address is a string, dob included, so no date parsing happens on this type.
 */
namespace mimevel.apiclient.secupay.models;
public class Contact
{
    public string forename { get; set; }
    public string surname { get; set; }
    public string companyname { get; set; }
    public string name { get; set; }
    public string salutation { get; set; }
    public string gender { get; set; }
    public string title { get; set; }
    public string email { get; set; }
    public string phone { get; set; }
    public string mobile { get; set; }
    public string fax { get; set; }
    public string dob { get; set; }
    public Address address { get; set; }
    public string picture { get; set; }
    public string urlWebsite { get; set; }
    public string birthplace { get; set; }
    public string nationality { get; set; }
}
